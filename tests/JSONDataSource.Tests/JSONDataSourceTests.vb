Imports System.IO
Imports System.Threading
Imports DataSourceAPI
Imports Xunit

''' <summary>
''' The test class is its own IDataSourceEvents callback, so each load the source reports lands in
''' the fields below.
''' </summary>
Public Class JSONDataSourceTests
    Implements IDataSourceEvents

    ''' <summary>
    ''' Set by OnTableChanged so a test can block until the source reports a load from its own
    ''' timer.
    ''' </summary>
    Private ReadOnly m_Changed As New ManualResetEventSlim(False)
    Private m_TableName As String

    Public Sub OnTableChanged(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnTableChanged
        m_TableName = e.TableName
        m_Changed.Set()
    End Sub

    ''' <summary>
    ''' Update errors are ignored here; a failed load shows up as a timed-out wait instead.
    ''' </summary>
    Public Sub OnUpdateError(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnUpdateError
    End Sub

    <Fact>
    Public Sub JSONFileWithArrayBecomesFlattenedTable()
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        File.WriteAllText(szPath, "{""items"":[{""a"":1,""b"":{""c"":""x""}},{""a"":2,""b"":{""c"":""y""}}]}")
        Try
            ' The class is used under the name it has; the test works only through the IDataSource
            ' interface.
            Dim source As IDataSource = New JSONDataSource.XMLDataSource()
            source.Configure(New Uri(szPath))
            source.SetCallback(Me)
            ' Waits up to 10 s for the first load.
            Assert.True(m_Changed.Wait(10000))
            ' Detaches the callback before reading the table, so no further events land in the
            ' fields.
            source.SetCallback(Nothing)

            Assert.Equal("JSON", m_TableName)
            Dim table = source.GetTable("JSON")
            ' The array under "items" becomes the rows, and the top-level key gives no column. The
            ' nested object b.c is flattened into the column name "b_c".
            Assert.Equal({"a", "b_c"}, table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
            Assert.Equal(2, table.Rows.Count)
            Assert.Equal("2", table.Rows(1)("a").ToString())
            Assert.Equal("y", table.Rows(1)("b_c").ToString())
        Finally
            File.Delete(szPath)
        End Try
    End Sub

    <Fact>
    Public Sub ChangedTextReloadsAndUnchangedTextDoesNot()
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".json")
        File.WriteAllText(szPath, "{""i"":[{""a"":1}]}")
        Try
            Dim source As New JSONDataSource.XMLDataSource()
            ' Polls every 100 ms, so the 800 ms wait below spans several ticks.
            source.TimerMilliseconds = 100
            source.Configure(New Uri(szPath))
            source.SetCallback(Me)
            Assert.True(m_Changed.Wait(10000))
            m_Changed.Reset()
            ' The tick that raised the event saves the file's stamp when it returns; let it finish first.
            Thread.Sleep(300)
            ' Only the stamp moves, not the text, so no reload may be reported.
            File.SetLastWriteTimeUtc(szPath, DateTime.UtcNow.AddMinutes(1))
            Assert.False(m_Changed.Wait(800))

            File.WriteAllText(szPath, "{""i"":[{""a"":2}]}")
            ' New text plus a later stamp must reload the file and raise the event again.
            File.SetLastWriteTimeUtc(szPath, DateTime.UtcNow.AddMinutes(2))
            Assert.True(m_Changed.Wait(10000))
            source.SetCallback(Nothing)
            Assert.Equal("2", source.GetTable("JSON").Rows(0)("a").ToString())
        Finally
            File.Delete(szPath)
        End Try
    End Sub
End Class
