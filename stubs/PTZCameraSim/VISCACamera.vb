' Stand-in for a VISCA-over-UDP PTZ camera (plain, or with the 2-byte 82 00 / 82 01 prefix) on 127.0.0.1.
Public Class VISCACamera
    Implements IDisposable

    Public ReadOnly State As New CameraState
    Private ReadOnly m_Socket As UdpClient
    Private ReadOnly m_Prefixed As Boolean

    ''' <summary>Port 0 picks a free port. Prefixed messages carry 82 00 (command) or 82 01 (inquiry) first.</summary>
    Public Sub New(port As Integer, prefixed As Boolean)
        m_Prefixed = prefixed
        m_Socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, port))
        Dim t As New Thread(AddressOf _Serve)
        t.IsBackground = True
        t.Start()
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_Socket.Client.LocalEndPoint, IPEndPoint).Port
        End Get
    End Property

    Private Sub _Serve()
        While True
            Dim ep As IPEndPoint = Nothing
            Dim m As Byte()
            Try
                m = m_Socket.Receive(ep)
            Catch ex As SocketException When ex.SocketErrorCode = SocketError.ConnectionReset
                Continue While
            Catch ex As Exception
                Exit While
            End Try
            If m_Prefixed Then
                If m.Length < 3 OrElse m(0) <> &H82 Then Continue While
                m = m.Skip(2).ToArray()
            End If
            If m.Length < 5 OrElse m(0) <> &H81 Then Continue While
            SyncLock State
                State.Update()
                If m(1) = &H9 Then
                    _Reply(ep, _Inquiry(m(2), m(3)))
                Else
                    ' Every command gets this ACK and the completion below straight away, even one
                    ' that _Command does not handle. A VISCA camera answers an unknown command
                    ' with the syntax error 90 60 02 FF instead, as _Inquiry does here for
                    ' inquiries.
                    _Reply(ep, {&H90, &H41, &HFF})
                    _Command(m)
                    _Reply(ep, {&H90, &H51, &HFF})
                End If
            End SyncLock
        End While
    End Sub

    Private Function _Inquiry(c1 As Byte, c2 As Byte) As Byte()
        If c1 = &H6 AndAlso c2 = &H12 Then
            Dim pan As Integer = If(State.Pan >= 0, CInt(State.Pan * 32767), 65535 + CInt(State.Pan * 32767))
            Dim tilt As Integer = If(State.Tilt > 0, 65535 - CInt(State.Tilt * 32767), CInt(-State.Tilt * 32767))
            Return New Byte() {&H90, &H50}.Concat(Nibbles(pan)).Concat(Nibbles(tilt)).Concat({CByte(&HFF)}).ToArray()
        ElseIf c1 = &H4 AndAlso (c2 = &H47 OrElse c2 = &H48) Then
            Dim v As Single = If(c2 = &H47, State.Zoom, State.Focus)
            Return New Byte() {&H90, &H50}.Concat(Nibbles(CInt(v * 32767))).Concat({CByte(&HFF)}).ToArray()
        End If
        Return {&H90, &H60, &H2, &HFF}
    End Function

    Private Sub _Command(m As Byte())
        Dim cmd As Integer = (CInt(m(1)) << 16) Or (CInt(m(2)) << 8) Or m(3)
        Select Case cmd
            Case &H10601 ' pan-tilt drive: VV WW XX YY, XX 1 left 2 right, YY 1 up 2 down, 3 stop
                State.PanSpeed = If(m(6) = 1, -1, If(m(6) = 2, 1, 0)) * m(4) / CSng(&H18)
                State.TiltSpeed = If(m(7) = 1, 1, If(m(7) = 2, -1, 0)) * m(5) / CSng(&H14)
            Case &H10602 ' absolute: VV WW 0Y 0Y 0Y 0Y 0Z 0Z 0Z 0Z
                ' The speeds VV and WW are ignored, and the head jumps to the target at once, so
                ' the completion goes out before any movement. A VISCA camera drives there at
                ' those speeds and sends the completion on arrival.
                Dim pan = FromNibbles(m, 6), tilt = FromNibbles(m, 10)
                State.Pan = If(pan > 32767, -(65535 - pan) / 32767.0F, pan / 32767.0F)
                State.Tilt = If(tilt > 32767, (65535 - tilt) / 32767.0F, -tilt / 32767.0F)
            Case &H10604 ' home
                State.Pan = 0 : State.Tilt = 0 : State.PanSpeed = 0 : State.TiltSpeed = 0
            Case &H10407 ' zoom 00 stop, 2p tele, 3p wide
                State.ZoomSpeed = Drive(m(4))
            Case &H10408 ' focus 00 stop, 2p far (position falls), 3p near (position rises)
                State.FocusSpeed = -Drive(m(4))
                If State.FocusSpeed <> 0 Then State.FocusMoved = If(State.FocusSpeed < 0, "far", "near")
            Case &H10447 ' zoom direct, with focus when 13 bytes long
                State.Zoom = FromNibbles(m, 4) / 32767.0F
                If m.Length = 13 Then State.Focus = FromNibbles(m, 8) / 32767.0F
            Case &H10438 ' focus mode 02 auto, 03 manual
                State.FocusManual = (m(4) = 3)
            Case &HA0202 ' tally LEDs
                State.Tally = m(4)
        End Select
    End Sub

    Private Shared Function Drive(p As Byte) As Single
        Dim s As Single = ((p And &HF) + 1) / 8.0F
        Return If((p And &HF0) = &H20, s, If((p And &HF0) = &H30, -s, 0))
    End Function

    Private Shared Function Nibbles(v As Integer) As Byte()
        Return {CByte((v >> 12) And &HF), CByte((v >> 8) And &HF), CByte((v >> 4) And &HF), CByte(v And &HF)}
    End Function

    Private Shared Function FromNibbles(m As Byte(), i As Integer) As Integer
        Return (CInt(m(i)) << 12) Or (CInt(m(i + 1)) << 8) Or (CInt(m(i + 2)) << 4) Or m(i + 3)
    End Function

    Private Sub _Reply(ep As IPEndPoint, b As Byte())
        m_Socket.Send(b, b.Length, ep)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Socket.Close()
    End Sub
End Class
