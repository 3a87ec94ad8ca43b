''' <summary>
''' Started by the host as: CefBrowserInstance.exe url width height transparent fps pipeName. The host
''' creates the named pipe and this instance connects to it. Commands arrive as lines "cmd value" and
''' go to Browser.SendMessage; events go back as lines "TextureReady name", "BrowserError code" and
''' "BrowserEnd". The instance ends when the host closes the pipe.
''' </summary>
Module Program

    Private WithEvents m_Browser As Browser
    Private WithEvents m_Exit As ConsoleExitHandler
    Private m_Writer As StreamWriter

    Sub Main(args() As String)

        Dim url As String = args(0)
        Dim width As Integer = Integer.Parse(args(1))
        Dim height As Integer = Integer.Parse(args(2))
        Dim transparent As Boolean = CBool(args(3))
        Dim fps As Integer = Integer.Parse(args(4))

        m_Exit = New ConsoleExitHandler
        WASAPI.WASAPIHelper.SetWASAPIMuted()

        ' Asynchronous, so that a write from the paint thread is not held up by the pending read.
        Dim pipe As New Pipes.NamedPipeClientStream(".", args(5), Pipes.PipeDirection.InOut, Pipes.PipeOptions.Asynchronous)
        pipe.Connect()
        m_Writer = New StreamWriter(pipe)
        m_Writer.AutoFlush = True
        Dim reader As New StreamReader(pipe)

        Cef.Initialize(New CefSettings)

        m_Browser = New Browser
        m_Browser.Create(url, width, height, transparent, fps)

        Dim line As String = reader.ReadLine
        While line IsNot Nothing
            Dim i As Integer = line.IndexOf(" "c)
            If i < 0 Then
                m_Browser.SendMessage(line, "")
            Else
                m_Browser.SendMessage(line.Substring(0, i), line.Substring(i + 1))
            End If
            line = reader.ReadLine
        End While

        m_Browser.Close()
        Cef.Shutdown()

    End Sub

    Private Sub Send(line As String)
        SyncLock m_Writer
            m_Writer.WriteLine(line)
        End SyncLock
    End Sub

    Private Sub m_Browser_TextureReady(sender As Object, e As BrowserEventArgs) Handles m_Browser.TextureReady
        Send("TextureReady " & e.SharedName)
    End Sub

    Private Sub m_Browser_BrowserError(sender As Object, e As BrowserEventArgs) Handles m_Browser.BrowserError
        Send("BrowserError " & e.Message)
    End Sub

    Private Sub m_Browser_BrowserEnd(sender As Object, e As EventArgs) Handles m_Browser.BrowserEnd
        Send("BrowserEnd")
    End Sub

    ''' <summary>
    ''' Windows ends the process soon after a close, logoff or shutdown, so the browser is closed here.
    ''' </summary>
    Private Sub m_Exit_ConsoleExiting(sender As Object, e As EventArgs) Handles m_Exit.ConsoleExiting
        m_Browser.Close()
        Environment.Exit(0)
    End Sub

End Module
