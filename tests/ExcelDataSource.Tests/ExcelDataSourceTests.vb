' Tests ExcelDataSource with the test class itself as the callback. Each OnTableChanged or
' OnUpdateError event is queued in a blocking collection, and NextEvent waits a bounded time for
' the next one. A test configures a source from a Uri: a hand-built xlsx zip, a CSV file, or a CSV
' served by a local HttpListener. It then sets TimerMilliseconds to 100 so ticks come quickly,
' attaches the callback, and reads tables once an event names them. Every test clears the callback
' at its end, and the per-test temp directory is deleted in Dispose.
Imports System.Collections.Concurrent
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text
Imports DataSourceAPI
Imports Xunit

Public Class ExcelDataSourceTests
    Implements IDataSourceEvents, IDisposable

    ''' <summary>
    ''' Filled by the source's callbacks, which may run on another thread. BlockingCollection lets
    ''' the test thread block until an event arrives.
    ''' </summary>
    Private ReadOnly m_Events As New BlockingCollection(Of DataSourceEventArgs)
    ''' <summary>
    ''' Each test gets a fresh, uniquely named temp directory, because xUnit builds one class
    ''' instance per test. Dispose removes it recursively.
    ''' </summary>
    Private ReadOnly m_Dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName

    ''' <summary>
    ''' Both handlers feed the same queue. A test tells a load from a failure by the TableName it
    ''' reads or by whether Exception is set.
    ''' </summary>
    Public Sub OnTableChanged(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnTableChanged
        m_Events.Add(e)
    End Sub

    Public Sub OnUpdateError(sender As Object, e As DataSourceEventArgs) Implements IDataSourceEvents.OnUpdateError
        m_Events.Add(e)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_Dir, True)
    End Sub

    ''' <summary>
    ''' TryTake's Boolean is ignored, so a timeout returns Nothing. The HTTP test relies on this
    ''' with Assert.Null to show that no reload was reported within the window.
    ''' </summary>
    Private Function NextEvent(Optional ms As Integer = 10000) As DataSourceEventArgs
        Dim e As DataSourceEventArgs = Nothing
        m_Events.TryTake(e, ms)
        Return e
    End Function

    ''' <summary>
    ''' Sets the tick interval before Configure and attaches the callback last, so every event after
    ''' that lands in m_Events.
    ''' </summary>
    Private Function Start(u As Uri) As Global.ExcelDataSource.ExcelDataSource
        Dim s As New Global.ExcelDataSource.ExcelDataSource()
        s.TimerMilliseconds = 100
        s.Configure(u)
        s.SetCallback(Me)
        Return s
    End Function

    ''' <summary>
    ''' Joins one row's values with "|" so a whole row compares as one string, for example "x|1.50".
    ''' </summary>
    Private Shared Function Cells(t As DataTable, i As Integer) As String
        Return String.Join("|", t.Rows(i).ItemArray)
    End Function

    ''' <summary>
    ''' Builds a two-sheet workbook from minimal parts. Prices has inline-string headers Name and
    ''' Price, then a row with x and 1.5 in style 1, whose cellXfs entry has numFmtId 2; the test
    ''' expects that value back formatted with "0.00". Second holds only the number 7 in A1.
    ''' </summary>
    Private Function WriteXlsx() As String
        Dim szPath As String = Path.Combine(m_Dir, "book.xlsx")
        Const M As String = "xmlns=""http://schemas.openxmlformats.org/spreadsheetml/2006/main"""
        Const R As String = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim parts As New Dictionary(Of String, String) From {
            {"xl/workbook.xml", "<workbook " & M & " xmlns:r=""" & R & """><sheets><sheet name=""Prices"" sheetId=""1"" r:id=""r1""/><sheet name=""Second"" sheetId=""2"" r:id=""r2""/></sheets></workbook>"},
            {"xl/_rels/workbook.xml.rels", "<Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""r1"" Type=""" & R & "/worksheet"" Target=""worksheets/s1.xml""/><Relationship Id=""r2"" Type=""" & R & "/worksheet"" Target=""worksheets/s2.xml""/></Relationships>"},
            {"xl/styles.xml", "<styleSheet " & M & "><cellXfs><xf numFmtId=""0""/><xf numFmtId=""2""/></cellXfs></styleSheet>"},
            {"xl/worksheets/s1.xml", "<worksheet " & M & "><sheetData><row r=""1""><c r=""A1"" t=""inlineStr""><is><t>Name</t></is></c><c r=""B1"" t=""inlineStr""><is><t>Price</t></is></c></row><row r=""2""><c r=""A2"" t=""inlineStr""><is><t>x</t></is></c><c r=""B2"" s=""1""><v>1.5</v></c></row></sheetData></worksheet>"},
            {"xl/worksheets/s2.xml", "<worksheet " & M & "><sheetData><row r=""1""><c r=""A1""><v>7</v></c></row></sheetData></worksheet>"}}
        ' Each dictionary entry becomes one zip entry. Disposing the StreamWriter closes that
        ' entry before the next is created, which ZipArchive's Create mode requires.
        Using z As New ZipArchive(File.Create(szPath), ZipArchiveMode.Create)
            For Each p In parts
                Using w As New StreamWriter(z.CreateEntry(p.Key).Open())
                    w.Write(p.Value)
                End Using
            Next
        End Using
        Return szPath
    End Function

    <Fact>
    Public Sub XlsxSheetsBecomeTablesAndSettingsSurviveState()
        ' first is only configured to produce state XML and never gets a callback. Its Uri and
        ' FirstRowColumnNames reach s through GetStateXML, which the header row turning into
        ' column names shows.
        Dim first As New Global.ExcelDataSource.ExcelDataSource()
        first.Configure(New Uri(WriteXlsx()))
        first.SetProperty("FirstRowColumnNames", "True")
        Dim s As New Global.ExcelDataSource.ExcelDataSource()
        s.TimerMilliseconds = 100
        s.Configure(first.GetStateXML())
        s.SetCallback(Me)

        ' One change event arrives per sheet, in workbook order.
        Assert.Equal("Prices", NextEvent().TableName)
        Assert.Equal("Second", NextEvent().TableName)
        Assert.Equal({"Prices", "Second"}, s.GetTableNames())
        Dim t As DataTable = s.GetTable("Prices")
        ' With FirstRowColumnNames True, row 1 becomes the column names, leaving one data row.
        Assert.Equal("Name|Price", String.Join("|", t.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName)))
        Assert.Equal(1, t.Rows.Count)
        Assert.Equal("x|" & (1.5).ToString("0.00"), Cells(t, 0))
        ' Second's only row is taken as its header too, so its single column is named "7".
        Assert.Equal("7", s.GetTable("Second").Columns(0).ColumnName)

        ' A property change reloads the unchanged file, once the tick that loaded it has finished.
        Threading.Thread.Sleep(300)
        ' Turning the setting off brings the header row back as data row 0.
        s.SetProperty("FirstRowColumnNames", "False")
        Assert.Equal("Prices", NextEvent().TableName)
        Assert.Equal("Name|Price", Cells(s.GetTable("Prices"), 0))
        s.SetCallback(Nothing)
    End Sub

    <Fact>
    Public Sub CsvAtHttpURLReloadsOnlyWhenTextChanged()
        ' Binding to port 0 lets the OS pick a free loopback port. The listener is stopped at once
        ' so HttpListener can use that port.
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim szURL As String = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        Dim szCSV As String = "a,b" & vbLf & "1,2"
        Using h As New HttpListener
            h.Prefixes.Add(szURL)
            h.Start()
            ' Answers every request, whatever the path, with the current szCSV. When the
            ' HttpListener is disposed, GetContext throws, and the empty Catch ends the thread
            ' quietly.
            Dim serve As New Threading.Thread(Sub()
                                                  Try
                                                      While True
                                                          Dim c As HttpListenerContext = h.GetContext()
                                                          Dim b() As Byte = Encoding.UTF8.GetBytes(szCSV)
                                                          c.Response.OutputStream.Write(b, 0, b.Length)
                                                          c.Response.Close()
                                                      End While
                                                  Catch ex As Exception
                                                  End Try
                                              End Sub)
            ' A background thread does not keep the test process alive.
            serve.IsBackground = True
            serve.Start()
            Dim s = Start(New Uri(szURL & "data.csv"))
            ' A CSV becomes one table named Sheet1. Without FirstRowColumnNames, "a,b" stays as
            ' row 0, so row 1 holds "1|2".
            Assert.Equal("Sheet1", NextEvent().TableName)
            Assert.Equal("1|2", Cells(s.GetTable("Sheet1"), 1))
            ' While the text is unchanged, about eight 100 ms ticks pass without any event.
            Assert.Null(NextEvent(800))

            ' The serving lambda captures szCSV, so reassigning it changes the next response, and
            ' the source then reports a change.
            szCSV = "a,b" & vbLf & "3,4"
            Assert.Equal("Sheet1", NextEvent().TableName)
            Assert.Equal("3|4", Cells(s.GetTable("Sheet1"), 1))
            s.SetCallback(Nothing)
        End Using
    End Sub

    <Fact>
    Public Sub FreeModeStopsReadingAt150Rows()
        Dim szPath As String = Path.Combine(m_Dir, "long.csv")
        ' Writes 200 rows. Only 150 come back from this source.
        File.WriteAllLines(szPath, Enumerable.Range(1, 200).Select(Function(i) i & ",x"))
        Dim s = Start(New Uri(szPath))
        Assert.Equal("Sheet1", NextEvent().TableName)
        Assert.Equal(150, s.GetTable("Sheet1").Rows.Count)
        s.SetCallback(Nothing)
    End Sub

    <Fact>
    Public Sub RepeatedHeaderStillLoads()
        Dim szPath As String = Path.Combine(m_Dir, "repeat.csv")
        ' The header repeats "a" and also has "A". Loading succeeds, and the first and third names
        ' are kept as written; the second column's name is not checked.
        File.WriteAllText(szPath, "a,a,A" & vbLf & "1,2,3")
        Dim s = Start(New Uri(szPath))
        s.SetProperty("FirstRowColumnNames", "True")
        Assert.Equal("Sheet1", NextEvent().TableName)
        Assert.Equal("a", s.GetTable("Sheet1").Columns(0).ColumnName)
        Assert.Equal("A", s.GetTable("Sheet1").Columns(2).ColumnName)
        Assert.Equal("1|2|3", Cells(s.GetTable("Sheet1"), 0))
        s.SetCallback(Nothing)
    End Sub

    <Fact>
    Public Sub LoadErrorReachesOnUpdateError()
        Dim szPath As String = Path.Combine(m_Dir, "bad.xlsx")
        ' A plain-text file with an xlsx extension. Start does not throw; the failure arrives as
        ' an event with Exception set.
        File.WriteAllText(szPath, "not a spreadsheet")
        Dim s = Start(New Uri(szPath))
        Assert.NotNull(NextEvent().Exception)
        s.SetCallback(Nothing)
    End Sub
End Class
