''' <summary>
''' Color text (RRGGBBAA hex), previews and the recent colors setting string.
''' </summary>
Public Class UIColorHelper

    Private Const MaxRecentColors As Integer = 24

    ''' <summary>
    ''' Draws the color over a checkerboard, so that its transparency shows.
    ''' </summary>
    Public Shared Sub CreateColorPreview(ByVal c As Color, ByVal b As Bitmap)
        Using g As Graphics = Graphics.FromImage(b)
            g.Clear(Color.White)
            For y As Integer = 0 To b.Height Step 8
                For x As Integer = ((y \ 8) Mod 2) * 8 To b.Width Step 16
                    g.FillRectangle(Brushes.LightGray, x, y, 8, 8)
                Next
            Next
            Using br As New SolidBrush(c)
                g.FillRectangle(br, 0, 0, b.Width, b.Height)
            End Using
        End Using
    End Sub

    Public Shared Function ToRGBA(ByVal c As Color) As String
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2") & c.A.ToString("X2")
    End Function

    ''' <summary>
    ''' Reads RRGGBB or RRGGBBAA, with or without a leading #. Other text throws.
    ''' </summary>
    Public Shared Function FromRGBA(ByVal value As String) As Color
        value = value.Trim().TrimStart("#"c)
        If value.Length <> 6 And value.Length <> 8 Then Throw New FormatException("Invalid color: " & value)
        Dim v As Integer() = New Integer() {0, 0, 0, 255}
        For i As Integer = 0 To value.Length \ 2 - 1
            v(i) = Convert.ToInt32(value.Substring(i * 2, 2), 16)
        Next
        Return Color.FromArgb(v(3), v(0), v(1), v(2))
    End Function

    Public Shared Function RecentColorsFromString(ByVal s As String) As Color()
        Dim list As New List(Of Color)
        If Not String.IsNullOrEmpty(s) Then
            For Each item As String In s.Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
                list.Add(FromRGBA(item))
            Next
        End If
        Return list.ToArray()
    End Function

    ''' <summary>
    ''' Puts c first in the recent colors, drops its older copy, and writes the list to settingString.
    ''' </summary>
    Public Shared Sub RecentColorsToString(ByVal c As Color, ByVal recent() As Color, ByRef settingString As String)
        Dim list As New List(Of String)
        list.Add(ToRGBA(c))
        If Not recent Is Nothing Then
            For Each r As Color In recent
                Dim s As String = ToRGBA(r)
                If Not list.Contains(s) And list.Count < MaxRecentColors Then list.Add(s)
            Next
        End If
        settingString = String.Join(",", list.ToArray())
    End Sub

End Class
