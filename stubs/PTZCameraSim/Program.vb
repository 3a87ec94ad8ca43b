' Stand-in camera program: serves one simulated PTZ camera on 127.0.0.1 until it is stopped.
Module Program
    ''' <summary>Arguments: cgi|visca|visca-prefixed [port]. Prints the camera state each second.</summary>
    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 1, Integer.Parse(args(1)), 0)
        Dim state As CameraState
        Select Case If(args.Length > 0, args(0), "")
            Case "cgi"
                Dim c As New CGICamera(port)
                port = c.Port : state = c.State
            Case "visca", "visca-prefixed"
                Dim c As New VISCACamera(port, args(0) = "visca-prefixed")
                port = c.Port : state = c.State
            Case Else
                Console.WriteLine("usage: PTZCameraSim cgi|visca|visca-prefixed [port]")
                Return
        End Select
        Console.WriteLine("{0} camera on 127.0.0.1:{1}", args(0), port)
        While True
            Thread.Sleep(1000)
            SyncLock state
                state.Update()
                Console.WriteLine("pan {0:0.000} tilt {1:0.000} zoom {2:0.000} focus {3:0.000} {5} tally {4}", state.Pan, state.Tilt, state.Zoom, state.Focus, state.Tally, state.FocusMoved)
            End SyncLock
        End While
    End Sub
End Module
