' Turns a workbook file or downloaded comma-delimited text into one DataTable per worksheet and
' serves those tables by sheet name. A file change loads the workbook from disk, while a URL
' change downloads text, ignores it when it is empty or equal to the last download, and parses it
' as CSV. Both paths end in LoadExcel, which swaps in new name and table arrays and then announces
' each sheet.
Imports GemBox.Spreadsheet
Imports System.Net
Imports System.IO

<DataSourceAPI.DataSourceAttribute("Excel/CSV", True)> Public Class ExcelDataSource
  Inherits DataSourceAPI.FileChangeDataSource

#Region "Implementation"
  Private m_TableNames(-1) As String
  Private m_Tables(-1) As DataTable
  ''' <summary>
  ''' Both arrays are read once into locals, and a length mismatch returns Nothing, since LoadExcel
  ''' assigns names and tables in two separate steps; the first equal name wins.
  ''' </summary>
  Public Overrides Function GetTable(szName As String) As DataTable
    Dim n() As String = m_TableNames
    Dim t() As DataTable = m_Tables
    If (Not n Is Nothing AndAlso Not t Is Nothing AndAlso n.Length = t.Length) Then
      For i As Integer = 0 To n.Length - 1
        If (n(i) = szName) Then
          Return t(i)
        End If
      Next
    End If
    Return Nothing
  End Function
  Public Overrides Function GetTableNames() As String()
    Return m_TableNames
  End Function
#End Region

#Region "File"
  Public Sub New()
    MyBase.New(1000)
    m_W.Encoding = System.Text.Encoding.UTF8
    SpreadsheetInfo.SetLicense("YOUR-LICENSE-KEY")
    AddHandler SpreadsheetInfo.FreeLimitReached, AddressOf FreeLimitReached
  End Sub
  Private Sub FreeLimitReached(sender As Object, e As FreeLimitEventArgs)
    e.FreeLimitReachedAction = FreeLimitReachedAction.Stop
  End Sub
  Protected Overrides Sub OnFileChanged(szPath As String)
    Dim x As ExcelFile = ExcelFile.Load(szPath)
    LoadExcel(x)
  End Sub
  Private Sub LoadExcel(x As ExcelFile)
    Dim arTNames As New List(Of String)
    Dim arTables As New List(Of DataTable)
    Dim bFirstRowColumnNames As Boolean = FirstRowColumnNames
    With x
      Dim tbl As DataTable
      For Each wsh As ExcelWorksheet In .Worksheets
        arTNames.Add(wsh.Name)
        tbl = New DataTable()
        Dim bFirst As Boolean = True
        For Each rw As ExcelRow In wsh.Rows
          Dim dr As DataRow = tbl.NewRow
          ' Rows can hold different numbers of allocated cells; after rows of 2 then 3 cells the
          ' table has 3 columns and the first row's third field is left empty.
          Dim nMaxCells As Integer = rw.AllocatedCells.Count
          For r As Integer = 0 To nMaxCells - 1
            Dim szValue As String = rw.AllocatedCells(r).GetFormattedValue()
            ' Columns grow to the widest row so far; only first-row cells name columns, and later
            ' extra columns, and a header text an earlier column already has, get default names.
            If (tbl.Columns.Count <= r) Then
              If (bFirstRowColumnNames AndAlso bFirst <> 0 AndAlso Not (tbl.Columns.Contains(szValue) AndAlso tbl.Columns(szValue).ColumnName = szValue)) Then
                tbl.Columns.Add(szValue.ToString())
              Else
                tbl.Columns.Add()
              End If
            End If
            dr.Item(r) = szValue
          Next
          ' With header mode on, the first row only names columns and is never stored as data.
          If (Not bFirstRowColumnNames OrElse Not bFirst) Then
            tbl.Rows.Add(dr)
          End If
          bFirst = False
        Next
        arTables.Add(tbl)
      Next
    End With
    ' The old tables stay in place until every sheet has parsed, so an exception from loading
    ' leaves them unchanged.
    m_TableNames = arTNames.ToArray()
    m_Tables = arTables.ToArray()
    For Each szName As String In arTNames
      OnTableChanged(szName)
    Next
  End Sub
#End Region

#Region "URL"
  Private m_W As WebClient = New WebClient()
  Private m_LastCSV As String = ""
  Protected Overrides Sub OnURLChanged(u As Uri)
    Dim sz As String = m_W.DownloadString(u)
    ' Identical text is not parsed again and raises no table notifications.
    If (Not String.IsNullOrEmpty(sz) AndAlso sz <> m_LastCSV) Then
      Using ms As MemoryStream = New MemoryStream(System.Text.Encoding.UTF8.GetBytes(sz))
        Dim loadOptions As CsvLoadOptions = New CsvLoadOptions(CsvType.CommaDelimited)
        Dim x As ExcelFile = ExcelFile.Load(ms, loadOptions)
        LoadExcel(x)
      End Using
      ' This is only reached after a successful load, so a failed parse is retried on the next
      ' download.
      m_LastCSV = sz
    End If
  End Sub
  Protected Overrides Sub SetFileChanged()
    MyBase.SetFileChanged()
    ' Clearing the cached text makes the next URL fetch reload even if the text is unchanged.
    m_LastCSV = ""
  End Sub
#End Region

#Region "Optionen"
  Public Overrides Function GetPropertyNames() As String()
    Dim s(0) As String
    s(0) = "FirstRowColumnNames"
    Return s
  End Function
#End Region
End Class
