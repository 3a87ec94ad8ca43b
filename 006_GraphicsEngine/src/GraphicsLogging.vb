''' <summary>
''' Logger that can be assigned a writer to handle output
''' </summary>
Public Class GraphicsLogging
    Private Shared m_Console As Boolean
    Private Shared m_Writer As IGraphicsLogWriter
    ''' <summary>
    ''' Whether the logger should write output to the console
    ''' </summary>
    Public Shared Property ToConsole() As Boolean
        Get
            Return m_Console
        End Get
        Set(value As Boolean)
            m_Console = value
        End Set
    End Property
    ''' <summary>
    ''' Writer for logging output
    ''' </summary>
    Public Shared Property Writer() As IGraphicsLogWriter
        Get
            Return m_Writer
        End Get
        Set(value As IGraphicsLogWriter)
            m_Writer = value
        End Set
    End Property
    ''' <summary>
    ''' Write output to log
    ''' </summary>
    ''' <param name="s">Severity</param>
    ''' <param name="message">Message</param>
    Public Shared Sub Write(s As GraphicsLoggingSeverity, message As String)
        Dim wholeMessage As String = Now.ToString() & " [" & s.ToString() & "] " & message
        If m_Console = True Then
            Console.WriteLine(wholeMessage)
        End If
        Dim writer As IGraphicsLogWriter = m_Writer
        If writer IsNot Nothing Then
            writer.Write(s, message)
        End If
    End Sub
    ''' <summary>
    ''' Write info output to log
    ''' </summary>
    ''' <param name="message">Message</param>
    ''' <param name="source">Source</param>
    Public Shared Sub WriteInfo(message As String, source As String)
        Write(GraphicsLoggingSeverity.Info, source & ": " & message)
    End Sub
    ''' <summary>
    ''' Write error output to log
    ''' </summary>
    ''' <param name="ex">Exception</param>
    ''' <param name="source">Source</param>
    Public Shared Sub WriteError(ex As Exception, source As String)
        Write(GraphicsLoggingSeverity.Error, source & vbNewLine & ex.ToString())
    End Sub
    ''' <summary>
    ''' Write warning output to log
    ''' </summary>
    ''' <param name="message">Message</param>
    ''' <param name="source">Source</param>
    Public Shared Sub WriteWarning(message As String, source As String)
        Write(GraphicsLoggingSeverity.Warning, source & ": " & message)
    End Sub
End Class
