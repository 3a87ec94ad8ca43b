Imports GraphicsEngine

''' <summary>
''' Starts the designer: licence, renderer factory, device, preview and log, then the main window.
''' </summary>
Public Module GTMain

    Public Licensing As GraphicsLicensing
    Public Factory As GraphicsFactory
    Public UIDevice As GraphicsDevice
    Public Preview As GraphicsPreview
    Public Log As New UILog()

    Private Const FPS As Integer = 60

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        GraphicsLogging.Writer = Log
        Licensing = New GraphicsLicensing()

        ' The Direct2D renderer needs a DirectX 10.1 card; without one the GDI renderer draws.
        Try
            Factory = New D2DEngine.D2DFactory(New GraphicsRational(FPS, 1))
            UIDevice = Factory.Device
        Catch ex As Exception
            GraphicsLogging.WriteError(ex, "Startup")
            Factory = New D2DEngine.GDIFactory(New GraphicsRational(FPS, 1))
            UIDevice = Factory.Device
        End Try
        Preview = New GraphicsPreview(UIDevice)

        Dim f As New frmmain()
        f.Startup()
        Application.Run(f)
    End Sub

    Public Sub Shutdown()
        If Preview IsNot Nothing Then Preview.Dispose()
        Preview = Nothing
        If Factory IsNot Nothing Then Factory.Dispose()
        Factory = Nothing
    End Sub

    Public Sub BrowseURL(url As String)
        Try
            Process.Start(url)
        Catch ex As Exception
            UIHelper.ShowError(ex, "Help")
        End Try
    End Sub

End Module

''' <summary>
''' Keeps what the engine logs, one line an entry, for the log window.
''' </summary>
Public Class UILog
    Implements IGraphicsLogWriter

    Private m_Text As New Text.StringBuilder()

    Public Sub Write(s As GraphicsLoggingSeverity, message As String) Implements IGraphicsLogWriter.Write
        SyncLock m_Text
            m_Text.AppendLine(DateTime.Now.ToString("HH:mm:ss") & " " & s.ToString() & ": " & message)
        End SyncLock
    End Sub

    Public Overrides Function ToString() As String
        SyncLock m_Text
            Return m_Text.ToString()
        End SyncLock
    End Function
End Class
