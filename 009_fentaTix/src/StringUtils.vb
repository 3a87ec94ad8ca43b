''' <summary>
''' Keeps only the characters Char.IsLetterOrDigit accepts, so "a-b 1" becomes "ab1".
''' </summary>
Public Class StringUtils

    Shared Function Sanitize(s As String) As String
        Dim sb As New Text.StringBuilder
        For Each c As Char In s
            If Char.IsLetterOrDigit(c) Then
                sb.Append(c)
            End If
        Next

        Return sb.ToString
    End Function
End Class
