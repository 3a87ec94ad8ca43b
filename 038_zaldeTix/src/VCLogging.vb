''' <summary>
''' Shared logger that appends lines, each stamped with the time and tagged with its severity, to a
''' daily vc-yyyyMMdd.log file. The file sits in a logs folder under the user's Documents directory,
''' which the shared constructor creates once before first use. Each write opens, appends to and
''' closes the file through WriteAllText with append set, so no handle stays open. The file name is
''' taken from the date at write time, so a new file starts each day. Any failure while writing is
''' ignored. WriteError puts the source first, then the full exception text after a CRLF.
''' </summary>
Public Class VCLogging
    Private Shared m_LogPath As String
    Public Shared ReadOnly Property LogPath() As String
        Get
            Return m_LogPath
        End Get
    End Property
    Shared Sub New()
        m_LogPath = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) + "\calneRelStorage\logs"
        If (Not IO.Directory.Exists(m_LogPath)) Then
            IO.Directory.CreateDirectory(m_LogPath)
        End If
    End Sub
    Public Shared Sub Write(ByVal s As VCLoggingSeverity, ByVal message As String)
        Dim line As String = Now.ToString() + " [" + s.ToString() + "] " + message
        WriteLogFile(line)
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

    Private Shared Sub WriteLogFile(ByVal message As String)
        Try
            Dim vcLog As String = m_LogPath + "\" + "vc-" + Now.ToString("yyyyMMdd") + ".log"
            My.Computer.FileSystem.WriteAllText(vcLog, message + vbCr & vbLf, True)
        Catch
            ' NO OP
        End Try
    End Sub
End Class
