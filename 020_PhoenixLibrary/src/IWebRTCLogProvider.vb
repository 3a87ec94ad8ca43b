''' <summary>
''' Implemented by the host application to receive a log message and its exception.
''' </summary>
Public Interface IWebRTCLogProvider
    Sub WriteLog(message As String, ex As Exception)
End Interface
