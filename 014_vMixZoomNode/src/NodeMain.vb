Imports norviRia

''' <summary>
''' The meeting node: a hidden form on the UI thread, with NodeContext relaying between the host's
''' pipe and the meeting instance. The host passes the ten arguments NodeContext.Startup reads.
''' </summary>
Module NodeMain
    <STAThread()>
    Sub Main()
        Dim f As New Form
        f.ShowInTaskbar = False
        f.Opacity = 0
        ' BeginInvoke needs the handle before the form is shown.
        Dim h As IntPtr = f.Handle
        Dim ctx As New NodeContext(f)
        Try
            ctx.Startup()
        Catch ex As Exception
            NodeLogging.WriteError(ex, "Startup")
            Return
        End Try
        Application.Run(ctx)
    End Sub
End Module
