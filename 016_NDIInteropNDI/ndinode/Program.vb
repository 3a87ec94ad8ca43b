''' <summary>
''' The NDI node helper that NDIReceiveProxy starts: args(0) is the pipe name. It serves the host's
''' commands until the pipe closes.
''' </summary>
Module Program
    Sub Main(args As String())
        UnhandledExceptionHandler.DisableErrorReporting()
        UnhandledExceptionHandler.Configure(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ndinode.log"))
        Using client As New NDINodeClient(args(0))
            client.Begin()
        End Using
    End Sub
End Module
