''' <summary>
''' Publishes every display and window until Ctrl+C. "omt" on the command line sends OMT instead of
''' NDI. Status is printed once a second, and new errors as they are logged.
''' </summary>
Module Program

    Sub Main(args As String())
        HAL.SetDPIAware()
        HAL.LoadLibraries()

        Dim server As New DesktopCaptureServer(args.Contains("omt", StringComparer.OrdinalIgnoreCase))
        server.Start()

        Dim done As New Threading.ManualResetEvent(False)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               done.Set()
                                           End Sub
        Dim shown As Integer = 0
        Do Until done.WaitOne(1000)
            Console.WriteLine("{0} {1}: {2} fps, {3} connections", If(server.IsOMT, "OMT", "NDI"), server.CaptureProvider, server.FPS, server.Connections)
            Dim log As String = server.ErrorLog
            If log.Length > shown Then
                Console.Error.Write(log.Substring(shown))
                shown = log.Length
            End If
        Loop

        server.Stop()
        server.Settings.Save()
    End Sub

End Module
