''' <summary>
''' Rows of color swatches. A click selects one and raises ColorChanged.
''' </summary>
Public Class UIColorPalette
    Inherits Control

    Private Const CellSize As Integer = 18
    ''' <summary>
    ''' Colours always go into the last row. Clear leaves one empty row, so AddColor and RowCount
    ''' never index an empty list.
    ''' </summary>
    Private m_Rows As New List(Of List(Of Color))
    Private m_SelectedColor As Color

    Public Event ColorChanged(sender As Object, e As EventArgs)

    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint, True)
        Clear()
    End Sub

    Public Sub Clear()
        m_Rows.Clear()
        m_Rows.Add(New List(Of Color))
        Invalidate()
    End Sub

    Public Sub AddColor(ByVal c As Color)
        m_Rows(m_Rows.Count - 1).Add(c)
        Invalidate()
    End Sub

    Public Sub AddNewRow()
        ' There is no Invalidate here because an empty row shows nothing until a colour is added
        ' to it.
        m_Rows.Add(New List(Of Color))
    End Sub

    ''' <summary>
    ''' The number of colors in the row being filled.
    ''' </summary>
    Public ReadOnly Property RowCount() As Integer
        Get
            Return m_Rows(m_Rows.Count - 1).Count
        End Get
    End Property

    Public Property SelectedColor() As Color
        Get
            Return m_SelectedColor
        End Get
        Set(ByVal value As Color)
            m_SelectedColor = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Integer division turns a pixel into a cell: with 18-pixel cells, a click at (40, 20) is
        ' row 1, column 2. Rows can differ in length, so col is checked against that row.
        Dim row As Integer = e.Y \ CellSize, col As Integer = e.X \ CellSize
        If row < m_Rows.Count AndAlso col < m_Rows(row).Count Then
            m_SelectedColor = m_Rows(row)(col)
            Invalidate()
            RaiseEvent ColorChanged(Me, EventArgs.Empty)
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        For row As Integer = 0 To m_Rows.Count - 1
            For col As Integer = 0 To m_Rows(row).Count - 1
                ' Each swatch is inset one pixel on every side, which leaves a 2-pixel gap between
                ' neighbours for the selection outline.
                Dim r As New Rectangle(col * CellSize + 1, row * CellSize + 1, CellSize - 2, CellSize - 2)
                Using b As New SolidBrush(m_Rows(row)(col))
                    e.Graphics.FillRectangle(b, r)
                End Using
                ' Selection is matched by ARGB value, so every swatch with the selected colour is
                ' outlined, duplicates included.
                If m_Rows(row)(col).ToArgb() = m_SelectedColor.ToArgb() Then e.Graphics.DrawRectangle(Pens.White, r)
            Next
        Next
    End Sub

End Class
