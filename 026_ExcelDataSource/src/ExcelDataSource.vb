' Loads a spreadsheet file, or comma-delimited CSV text downloaded from a URL, into one DataTable
' per worksheet, keyed by worksheet name. A file change and a URL change both end in LoadExcel.
' LoadExcel rebuilds the parallel name and table arrays and then reports each table as changed.
' The URL path keeps the last downloaded text so that an unchanged download is skipped, and
' SetFileChanged clears that text.
Imports DataSourceAPI
Imports GemBox.Spreadsheet
Imports System.IO
Imports System.Net

<DataSourceAttribute("Excel/CSV",True)>
Public Class ExcelDataSource
    Inherits FileChangeDataSource

    ''' <summary>
    ''' Parallel arrays: the name at index i in m_TableNames belongs to the table at index i in
    ''' m_Tables. LoadExcel replaces both on every load.
    ''' </summary>
    Private m_TableNames() As String = {}
    Private m_Tables() As DataTable = {}

    Private m_W As New WebClient
    Private m_LastCSV As String = ""

    Private Const MAX_ROWS As Integer = 20000

    Public Overrides Function GetTable(szName As String) As DataTable
        Dim aNames() As String  = m_TableNames
        Dim tables() As DataTable = m_Tables

        ' The fields are copied to locals first. The length check then returns Nothing instead of
        ' failing if the two arrays ever differ in length.
        If ((Not aNames Is Nothing) AndAlso (Not tables Is Nothing) AndAlso (aNames.Length = tables.Length)) Then
            For i As Integer = 0 To aNames.Length-1
                If (aNames(i) = szName) Then
                    Return tables(i)
                End If
            Next
        End If

        Return Nothing
    End Function

    Public Overrides Function GetTableNames() As String()
        Return m_TableNames
    End Function

    Public Sub New()
        MyBase.New(1000)

        m_W.Encoding = System.Text.Encoding.UTF8

        SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")
        AddHandler SpreadsheetInfo.FreeLimitReached, AddressOf FreeLimitReached
    End Sub

    Private Sub FreeLimitReached(ByVal sender As Object, ByVal e As FreeLimitEventArgs)
        e.FreeLimitReachedAction = FreeLimitReachedAction.Stop
    End Sub

    Protected Overrides Sub OnFileChanged(szPath As String)
        LoadExcel(ExcelFile.Load(szPath))
    End Sub

    Private Sub LoadExcel(x As ExcelFile)
        Dim aT As New List(Of String)
        Dim aTable As New List(Of DataTable)
        Dim fFirstRowColumnNames As Boolean = Me.FirstRowColumnNames

        For Each w as ExcelWorksheet in x.Worksheets
            aT.Add(w.Name)

            Dim t As New DataTable
            Dim f As Boolean = True
            Dim i As Integer = 0

            For Each r as ExcelRow In w.Rows
                Dim dr As DataRow = t.NewRow
                ' Only allocated cells are read, so a row's width is its allocated cell count.
                Dim c As Integer = r.AllocatedCells.Count
                For j As Integer = 0 To c-1
                    Dim v As String = r.AllocatedCells.Item(j).GetFormattedValue()

                    ' A column is added when a wider row first reaches it, so only columns the
                    ' first row covers get header names. A header text already used by an earlier
                    ' column gets a default name instead.
                    If (t.Columns.Count <= j) Then
                        If (fFirstRowColumnNames AndAlso f AndAlso Not (t.Columns.Contains(v) AndAlso t.Columns(v).ColumnName = v)) Then
                            t.Columns.Add(v.ToString())
                        Else
                            t.Columns.Add()
                        End If
                    End If

                    ' Each cell is stored as its formatted display text, never as its raw typed
                    ' value.
                    dr(j) = v
                Next
                ' With FirstRowColumnNames on, the first row supplies only the headers and is not
                ' added as data.
                If (Not fFirstRowColumnNames OrElse Not f) Then
                    t.Rows.Add(dr)
                End If
                f = False
                i += 1
                ' The check runs after the row is counted, so with MAX_ROWS at 20000 the loop
                ' stops after the 20001st row, header row included.
                If (i > MAX_ROWS) Then Exit For
            Next

            aTable.Add(t)
        Next

        m_TableNames = aT.ToArray()
        m_Tables = aTable.ToArray()

        ' The events are raised only after both arrays are replaced, so a handler that calls
        ' GetTable sees the new data.
        For Each n as String In aT
           OnTableChanged(n)
        Next
    End Sub

    Protected Overrides Sub OnURLChanged(u As Uri)
        Dim sz As String = m_W.DownloadString(u)

        ' An empty download, or text identical to the last loaded CSV, leaves the current tables
        ' unchanged.
        If ((Not String.IsNullOrEmpty(sz)) AndAlso (sz <> m_LastCSV)) Then
            Using m As New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sz))
                Dim o As New CsvLoadOptions(CsvType.CommaDelimited)
                Dim x As ExcelFile = ExcelFile.Load(m, o)
                LoadExcel(x)

            End Using
            m_LastCSV = sz
        End If
    End Sub

    Protected Overrides Sub SetFileChanged()
        MyBase.SetFileChanged()
        ' Clearing the cached text makes the next URL download reload even if its content has not
        ' changed.
        m_LastCSV = ""
    End Sub

    ''' <summary>
    ''' FirstRowColumnNames is the only property this source exposes.
    ''' </summary>
    Public Overrides Function GetPropertyNames() As String()
        Dim aNames(0) As String
        aNames(0) = "FirstRowColumnNames"
        Return aNames
    End Function
End Class
