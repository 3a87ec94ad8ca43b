''' <summary>
''' Daily log files of the meeting node, as VCLogging keeps them for the codec library.
''' </summary>
Public Class NodeLogging
    Private Shared m_LogPath As String

    Shared Sub New()
        m_LogPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\calneRelStorage\logs"
        If (Not IO.Directory.Exists(m_LogPath)) Then
            IO.Directory.CreateDirectory(m_LogPath)
        End If
    End Sub
    Public Shared Sub Write(ByVal s As VCLoggingSeverity, ByVal message As String)
        WriteLogFile(Now.ToString() + " [" + s.ToString() + "] " + message)
    End Sub
    Public Shared Sub WriteInfo(ByVal message As String)
        Write(VCLoggingSeverity.Info, message)
    End Sub
    Public Shared Sub WriteError(ByVal ex As Exception, ByVal source As String)
        Write(VCLoggingSeverity.[Error], source + vbCr & vbLf & ex.ToString())
    End Sub
    Public Shared Sub WriteWarning(ByVal message As String)
        Write(VCLoggingSeverity.Warning, message)
    End Sub

    ''' <summary>
    ''' Appends per call; a failure drops the line.
    ''' </summary>
    Private Shared Sub WriteLogFile(ByVal message As String)
        Try
            Dim nodeLog As String = m_LogPath + "\" + "node-" + Now.ToString("yyyyMMdd") + ".log"
            IO.File.AppendAllText(nodeLog, message + vbCr & vbLf)
        Catch
            ' NO OP
        End Try
    End Sub
End Class
