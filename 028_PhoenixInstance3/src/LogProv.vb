''' <summary>
''' Receives IceLink log entries through DoLog and drops those with no message or whose text
''' contains "report" or "PLI" (case-sensitive). Each remaining message goes to WriteLog, followed
''' by the exception text when an exception is attached.
''' </summary>
Public Class LogProv
    Inherits VALMEBEX.IceLink.LogProvider

#Region "Methods"

    Private Sub WriteLog(ByVal message As String)
        Try
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Overridden Methods"

    Protected Overrides Sub DoLog(ByVal timestamp As Date, ByVal level As VALMEBEX.IceLink.LogLevel, ByVal tag As String, ByVal message As String, ByVal ex As System.Exception)
        If message Is Nothing OrElse message.Contains("report") = True OrElse message.Contains("PLI") = True Then
            Return
        End If

        WriteLog(message)
        If ex IsNot Nothing Then
            WriteLog(ex.ToString())
        End If
    End Sub

#End Region

End Class
