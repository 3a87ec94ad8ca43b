''' <summary>
''' Removes every character that is not a letter or digit, so "Cam-1 (A)" becomes "Cam1A".
''' </summary>
Public Class StringUtils
    Public Shared Function Sanitize(ByVal s As String) As String
        Dim builder As New System.Text.StringBuilder()
        For Each c As Char In s
            If [Char].IsLetterOrDigit(c) Then
                builder.Append(c)
            End If
        Next
        Return builder.ToString()
    End Function
End Class
