' Stand-in for an HTTP CGI PTZ camera: answers inquiry.cgi?inq=ptzf and ptzf.cgi (Move, AbsolutePTZF) on 127.0.0.1.
Public Class CGICamera
    Implements IDisposable

    Public ReadOnly State As New CameraState
    Public ReadOnly Port As Integer
    Private ReadOnly m_Listener As New HttpListener
    ' Movement ranges reported to the client, in camera units.
    Private Const PAN_MIN As Short = -&H2200, PAN_MAX As Short = &H2200
    Private Const TILT_MIN As Short = -&H400, TILT_MAX As Short = &H1200
    Private Const ZOOM_MAX As Short = &H4000
    Private Const PANTILT_VELOCITY As Integer = 24, ZOOM_VELOCITY As Integer = 8

    ''' <summary>Port 0 picks a free port.</summary>
    Public Sub New(port As Integer)
        If port = 0 Then
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            port = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()
        End If
        Me.Port = port
        m_Listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        m_Listener.Start()
        Dim t As New Thread(AddressOf _Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub _Serve()
        While m_Listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = m_Listener.GetContext()
            Catch ex As Exception
                Exit While
            End Try
            Dim body As String = ""
            SyncLock State
                State.Update()
                Dim q = ctx.Request.QueryString
                If ctx.Request.Url.AbsolutePath.EndsWith("/inquiry.cgi") AndAlso q("inq") = "ptzf" Then
                    body = "AbsolutePTZF=" & ToHex(State.Pan, PAN_MIN, PAN_MAX) & "," & ToHex(State.Tilt, TILT_MIN, TILT_MAX) & "," &
                        ToHex(State.Zoom, 0, ZOOM_MAX) & "," & ToHex(State.Focus, 0, ZOOM_MAX) &
                        "&PanMovementRange=" & ToHex(-1, PAN_MIN, PAN_MAX) & "," & ToHex(1, PAN_MIN, PAN_MAX) &
                        "&TiltMovementRange=" & ToHex(-1, TILT_MIN, TILT_MAX) & "," & ToHex(1, TILT_MIN, TILT_MAX) &
                        "&ZoomMovementRange=0000," & ToHex(1, 0, ZOOM_MAX) &
                        "&PanTiltMaxVelocity=" & PANTILT_VELOCITY & "&ZoomMaxVelocity=" & ZOOM_VELOCITY
                ElseIf ctx.Request.Url.AbsolutePath.EndsWith("/ptzf.cgi") Then
                    If q("AbsolutePTZF") IsNot Nothing Then
                        Dim a = q("AbsolutePTZF").Split(","c)
                        State.Pan = FromHex(a(0), PAN_MIN, PAN_MAX)
                        State.Tilt = FromHex(a(1), TILT_MIN, TILT_MAX)
                        State.Zoom = FromHex(a(2), 0, ZOOM_MAX)
                    ElseIf q("Move") IsNot Nothing Then
                        _Move(q("Move").Split(","c))
                    End If
                Else
                    ctx.Response.StatusCode = 404
                End If
            End SyncLock
            Dim b = Text.Encoding.UTF8.GetBytes(body)
            ctx.Response.OutputStream.Write(b, 0, b.Length)
            ctx.Response.Close()
        End While
    End Sub

    ''' <summary>Move=direction,speed,Image1 or Move=stop,pantilt|zoom,Image1.</summary>
    Private Sub _Move(m As String())
        If m(0) = "stop" Then
            If m(1) = "zoom" Then State.ZoomSpeed = 0 Else State.PanSpeed = 0 : State.TiltSpeed = 0
            Return
        End If
        Dim s As Single = CSng(Integer.Parse(m(1)))
        Select Case m(0)
            Case "tele" : State.ZoomSpeed = s / ZOOM_VELOCITY
            Case "wide" : State.ZoomSpeed = -s / ZOOM_VELOCITY
            Case Else
                State.PanSpeed = If(m(0).Contains("left"), -s, If(m(0).Contains("right"), s, 0)) / PANTILT_VELOCITY
                State.TiltSpeed = If(m(0).StartsWith("up"), s, If(m(0).StartsWith("down"), -s, 0)) / PANTILT_VELOCITY
        End Select
    End Sub

    Private Shared Function ToHex(v As Single, min As Short, max As Short) As String
        Return CShort(If(v > 0, v * max, -v * min)).ToString("x4")
    End Function

    Private Shared Function FromHex(s As String, min As Short, max As Short) As Single
        Dim v As Short = Convert.ToInt16(s, 16)
        Return If(v < 0, CSng(v) / -min, CSng(v) / max)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Listener.Close()
    End Sub
End Class
