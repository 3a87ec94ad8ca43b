Imports System.Collections.Concurrent
Imports System.IO
Imports DataSourceAPI
Imports Xunit

''' <summary>
''' The test class is the data source's callback target. OnTableChanged queues each changed table
''' name, so tests can wait for an event with a timeout.
''' </summary>
Public Class XMLDataSourceTests
    Implements IDataSourceEvents

    Private ReadOnly m_Events As New BlockingCollection(Of String)
    ''' <summary>
    ''' A unique temp file per test instance, so tests running at the same time never share one.
    ''' </summary>
    Private ReadOnly m_Path As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")

    Public Sub OnTableChanged(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnTableChanged
        m_Events.Add(e.TableName)
    End Sub

    Public Sub OnUpdateError(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnUpdateError
    End Sub

    Private Function Start(szXPath As String) As Global.XMLDataSource.XMLDataSource
        ' The document holds two i items plus an empty j element. The source polls every 100 ms,
        ' and the callback is registered only after the path and XPath are set.
        File.WriteAllText(m_Path, "<r><i id=""1""><n>a</n></i><i id=""2""><n>b</n></i><j/></r>")
        Dim s As New Global.XMLDataSource.XMLDataSource()
        s.TimerMilliseconds = 100
        s.Configure(New Uri(m_Path))
        s.SetProperty("XPath", szXPath)
        s.SetCallback(Me)
        Return s
    End Function

    Private Shared Function Rows(s As IDataSource) As String
        ' Cells are joined with "|" and rows with ";", so two rows read like "1|a;2|b".
        Return String.Join(";", s.GetTable("XML").Rows.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Function

    <Fact>
    Public Sub XPathSelectsNodesIntoTableXML()
        Dim s = Start("")
        Dim szName As String = Nothing
        ' With an empty XPath, no event arrives within 1.5 s and there is no XML table.
        Assert.False(m_Events.TryTake(szName, 1500))
        Assert.Null(s.GetTable("XML"))

        s.SetProperty("XPath", "//i")
        Assert.True(m_Events.TryTake(szName, 10000))
        Assert.Equal("XML", szName)
        ' The id attribute and the n child both become columns, in that order.
        Assert.Equal({"id", "n"}, s.GetTable("XML").Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        Assert.Equal("1|a;2|b", Rows(s))
        s.SetCallback(Nothing)
        File.Delete(m_Path)
    End Sub

    <Fact>
    Public Sub MalformedStateKeepsTheSettings()
        Dim s As New Global.XMLDataSource.XMLDataSource()
        s.SetProperty("XPath", "//i")
        ' A settings string that is cut off throws XmlException and leaves the earlier XPath in
        ' place.
        Assert.Throws(Of System.Xml.XmlException)(Sub() s.Configure("<xml><XPath>//j"))
        Assert.Equal("//i", s.GetProperty("XPath"))
    End Sub

    <Fact>
    Public Sub ChangedFileIsReloadedOnNextTick()
        Dim s = Start("//i")
        Dim szName As String = Nothing
        Assert.True(m_Events.TryTake(szName, 10000))
        ' The tick that raised the event saves the file's stamp when it returns; let it finish first.
        Threading.Thread.Sleep(300)
        File.WriteAllText(m_Path, "<r><i id=""3""><n>c</n></i></r>")
        ' The write time is pushed a minute ahead, so the reload does not depend on this write
        ' getting a newer stamp than the first one.
        File.SetLastWriteTimeUtc(m_Path, DateTime.UtcNow.AddMinutes(1))
        Assert.True(m_Events.TryTake(szName, 10000))
        ' The reload replaces the whole table, so only the new row remains.
        Assert.Equal("3|c", Rows(s))
        s.SetCallback(Nothing)
        File.Delete(m_Path)
    End Sub
End Class
