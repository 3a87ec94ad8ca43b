' Stand-in for the spreadsheet library (not served): reads xls, xlsx and csv through ExcelDataReader, in free mode only.
Imports System.Globalization
Imports System.IO
Imports ExcelDataReader
Imports ExcelNumberFormat

Public Enum FreeLimitReachedAction
    ThrowException
    [Stop]
End Enum

Public Class FreeLimitEventArgs
    Inherits EventArgs

    Public Property FreeLimitReachedAction As FreeLimitReachedAction = FreeLimitReachedAction.ThrowException
End Class

Public NotInheritable Class SpreadsheetInfo
    ' Free mode: no key lifts these limits.
    Friend Const MAX_SHEETS As Integer = 5
    Friend Const MAX_ROWS As Integer = 150

    Public Shared Event FreeLimitReached As EventHandler(Of FreeLimitEventArgs)

    Public Shared Sub SetLicense(szKey As String)
    End Sub

    ' True when reading is to stop; ThrowException (also with no handler) throws.
    Friend Shared Function OnFreeLimitReached(sender As Object) As Boolean
        Dim e As New FreeLimitEventArgs
        RaiseEvent FreeLimitReached(sender, e)
        If (e.FreeLimitReachedAction = FreeLimitReachedAction.Stop) Then Return True
        Throw New InvalidOperationException("Free limit reached: " & MAX_SHEETS & " sheets, " & MAX_ROWS & " rows a sheet.")
    End Function
End Class

Public Enum CsvType
    CommaDelimited
End Enum

Public Class CsvLoadOptions
    ''' <summary>
    ''' The CSV type is ignored, and Load always reads with a comma.
    ''' </summary>
    Public Sub New(t As CsvType)
    End Sub
End Class

Public Class ExcelFile
    Private m_Worksheets As New List(Of ExcelWorksheet)

    Public ReadOnly Property Worksheets As List(Of ExcelWorksheet)
        Get
            Return m_Worksheets
        End Get
    End Property

    Public Shared Function Load(szPath As String) As ExcelFile
        Using s As Stream = File.OpenRead(szPath)
            If (Path.GetExtension(szPath).ToLowerInvariant() = ".csv") Then Return Load(s, New CsvLoadOptions(CsvType.CommaDelimited))
            Return Read(ExcelReaderFactory.CreateReader(s))
        End Using
    End Function

    Public Shared Function Load(s As Stream, o As CsvLoadOptions) As ExcelFile
        ' o is not read: the comma separator and the UTF-8 fallback are fixed here, while GemBox
        ' takes the separator from the options.
        Dim c As New ExcelReaderConfiguration
        c.AutodetectSeparators = New Char() {","c}
        c.FallbackEncoding = System.Text.Encoding.UTF8
        Return Read(ExcelReaderFactory.CreateCsvReader(s, c))
    End Function

    Private Shared Function Read(r As IExcelDataReader) As ExcelFile
        Dim x As New ExcelFile
        Using r
            Do
                If (x.m_Worksheets.Count = SpreadsheetInfo.MAX_SHEETS AndAlso SpreadsheetInfo.OnFreeLimitReached(x)) Then Exit Do
                ' A CSV has no sheet name.
                Dim w As New ExcelWorksheet(If(String.IsNullOrEmpty(r.Name), "Sheet" & (x.m_Worksheets.Count + 1), r.Name))
                x.m_Worksheets.Add(w)
                While r.Read()
                    If (w.Rows.Count = SpreadsheetInfo.MAX_ROWS AndAlso SpreadsheetInfo.OnFreeLimitReached(x)) Then Return x
                    Dim row As New ExcelRow
                    Dim n As Integer = r.FieldCount
                    ' The reader's field count is sheet-wide; a row ends at its last filled cell.
                    While (n > 0 AndAlso r.IsDBNull(n - 1))
                        n -= 1
                    End While
                    For i As Integer = 0 To n - 1
                        row.AllocatedCells.Add(New ExcelCell(r.GetValue(i), r.GetNumberFormatString(i)))
                    Next
                    w.Rows.Add(row)
                End While
            Loop While r.NextResult()
        End Using
        Return x
    End Function
End Class

Public Class ExcelWorksheet
    Private m_Name As String
    Private m_Rows As New List(Of ExcelRow)

    Friend Sub New(szName As String)
        m_Name = szName
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property Rows As List(Of ExcelRow)
        Get
            Return m_Rows
        End Get
    End Property
End Class

Public Class ExcelRow
    Private m_Cells As New List(Of ExcelCell)

    Public ReadOnly Property AllocatedCells As List(Of ExcelCell)
        Get
            Return m_Cells
        End Get
    End Property
End Class

Public Class ExcelCell
    Private m_Value As Object
    Private m_Format As String

    Friend Sub New(v As Object, szFormat As String)
        m_Value = v
        m_Format = szFormat
    End Sub

    Public Function GetFormattedValue() As String
        If (m_Value Is Nothing) Then Return ""
        If (Not String.IsNullOrEmpty(m_Format)) Then
            Dim f As New NumberFormat(m_Format)
            If (f.IsValid) Then Return f.Format(m_Value, CultureInfo.CurrentCulture)
        End If
        Return Convert.ToString(m_Value, CultureInfo.CurrentCulture)
    End Function
End Class
