Imports PTZProvider

''' <summary>
''' Registers the display name and the connection hint shown to the user.
''' </summary>
<PTZProviderAttribute("iSmart VISCA UDP", "IP Address", "x.x.x.x")> _
Public Class VISCAUDPProvider
    Implements IPTZProvider2

    Private Const UDP_PORT As Integer = 45678
    Private m_UDPClient As System.Net.Sockets.UdpClient

    Public Sub Connect(ByVal connection As String) Implements PTZProvider.IPTZProvider2.Connect

        ' Calling Connect again while connected does nothing, even with a different address.
        If (m_UDPClient Is Nothing) Then

            If (Not connection.ToLower.StartsWith("udp://")) Then
                ' Uri needs a scheme to parse a bare host. With udp the port stays unset unless
                ' given, so UDP_PORT is used.
                connection = "udp://" + connection
            End If

            Dim myUri As New System.Uri(connection)
            Dim port As Integer = UDP_PORT
            If (myUri.Port > 0) Then
                port = myUri.Port
            End If

            ' Set only after the connect succeeds, so a failed Connect can be tried again.
            Dim client As New System.Net.Sockets.UdpClient
            client.Connect(myUri.Host, port)
            m_UDPClient = client
            ' Must stay non-blocking, or _ReadNextData would hang on a camera that never answers.
            m_UDPClient.Client.Blocking = False

            ' A second query is tried before giving up, since one datagram or reply may be lost.
            Dim pos As PTZPosition = GetPosition()
            If (pos Is Nothing) Then
                pos = GetPosition()

                If (pos Is Nothing) Then
                    ' Clearing the client keeps IsConnected false and lets a later Connect try
                    ' again.
                    m_UDPClient = Nothing
                    Throw New PTZException("Could not connect to PTZ")
                End If
            End If

        End If


    End Sub

    Public Sub Disconnect() Implements PTZProvider.IPTZProvider2.Disconnect

        If (m_UDPClient IsNot Nothing) Then
            m_UDPClient.Close()
            m_UDPClient = Nothing
        End If

    End Sub

    Public Sub Focus(ByVal f As PTZProvider.FocusCommand, ByVal speed As Single) Implements PTZProvider.IPTZProvider2.Focus
         
    End Sub

    Public Sub SetPosition(ByVal p As PTZProvider.PTZPosition) Implements PTZProvider.IPTZProvider2.SetPosition
        ' Moves at full pan-tilt and zoom speed.
        SetPosition2(p, 1, 1)
    End Sub

    Public Sub SetPosition2(ByVal p As PTZPosition, ByVal panTiltSpeed As Single, ByVal zoomSpeed As Single) Implements PTZProvider.IPTZProvider2.SetPosition2

        '8x 01 06 02 VV WW 0Y Y1 Y0 Y0 0Z Z1 Z0 Z0 FF
        'Command Pan-tiltDrive( VV=Pan-tiltMove,WW=Pan-tiltMove,VV()=Panspeed 0(whole-stop)-18,WW()=Tiltspeed 0(whole-stop)-14) Y~Y0:PanposiZ~Z0:Tiltposi

        Const PAN_MAX As UInt32 = 65535 'FFFF

        Const TILT_MAX As UInt32 = 65535    'FFFF

        Dim PanValue As UInt32 = 0
        If (p.Pan > 0) Then
            ' Negative pan wraps below 65535, so -0.25 gives 65535 - 8191.75, which rounds to
            ' 57343. GetPosition maps values above 32767 back to negative pan.
            PanValue = CUInt(p.Pan * 32767)
        ElseIf (p.Pan < 0) Then
            PanValue = CUInt(PAN_MAX + (p.Pan * 32767))
        End If


        Dim TiltValue As UInt32 = 0
        If (p.Tilt > 0) Then
            ' Tilt is mirrored: positive tilt sits at the top of the range, so 0.5 gives 49151.5,
            ' which rounds to 49152. GetPosition decodes it the same mirrored way.
            TiltValue = CUInt(TILT_MAX - (p.Tilt * 32767))
        ElseIf (p.Tilt < 0) Then
            TiltValue = CUInt(p.Tilt * -1 * 32767)
        End If


        'S:81 01 06 02 06 10 00 00 FF
        Dim b(16) As Byte
        ' Commands start with 82 00 and inquiries with 82 01, ahead of the 81 message.
        b(0) = &H82
        b(1) = &H0
        b(2) = &H81
        b(3) = &H1
        b(4) = &H6
        b(5) = &H2
        b(6) = &H18
        b(7) = &H14
        b(8) = &H0
        b(9) = &H0
        b(10) = &H0
        b(11) = &H0
        b(12) = &H0
        b(13) = &H0
        b(14) = &H0
        b(15) = &H0
        b(16) = &HFF

        'Set Speed
        If (panTiltSpeed = 0) Then
            ' A zero speed is raised to 0.1, giving bytes 2 and 2 rather than 0. Speed 1 gives 24
            ' and 20.
            panTiltSpeed = 0.1
        End If
        b(6) = CByte(&H18 * panTiltSpeed)
        b(7) = CByte(&H14 * panTiltSpeed)


        ' Each of the four bytes carries one hex digit of the 16-bit value, most significant
        ' first, so 0x1234 goes out as 01 02 03 04.
        b(11) = PanValue And 15
        b(10) = (PanValue >> 4) And 15
        b(9) = (PanValue >> 8) And 15
        b(8) = (PanValue >> 12) And 15

        b(15) = TiltValue And 15
        b(14) = (TiltValue >> 4) And 15
        b(13) = (TiltValue >> 8) And 15
        b(12) = (TiltValue >> 12) And 15

        _S(b)

        '        8x 01 04 47 0Z 0Z 0Z 0Z FF
        'Command Direct-zoom(Z~Z=ZoomPosi)

        Dim ZoomValue As UInt32 = CUInt(p.Zoom * 32767)

        'S:81 01 04 47 44 00 01 FF
        ReDim b(10)
        b(0) = &H82
        b(1) = &H0
        b(2) = &H81
        b(3) = &H1
        b(4) = &H4
        b(5) = &H47
        b(6) = &H0
        b(7) = &H0
        b(8) = &H0
        b(9) = &H0
        b(10) = &HFF
        b(9) = ZoomValue And 15
        b(8) = (ZoomValue >> 4) And 15
        b(7) = (ZoomValue >> 8) And 15
        b(6) = (ZoomValue >> 12) And 15
        _S(b)

    End Sub
     
    Private Sub _S(ByVal b As Byte())
        ' Each array goes out as one datagram. Connect must have run first.
        m_UDPClient.Send(b, b.Length)
    End Sub

    Public Function GetPosition() As PTZProvider.PTZPosition Implements PTZProvider.IPTZProvider2.GetPosition
        'C->P: 81 09 06 12 FF
        Dim b As Byte() = New Byte() {&H82, &H1, &H81, &H9, &H6, &H12, &HFF}
        _S(b)

        'x 50 0p 0p 0p 0p 0t 0t 0t 0t FF
        b = _ReadNextData(11)
        ' The reply must be 11 bytes with 50 in its second byte. Anything else gives Nothing.
        If (b IsNot Nothing AndAlso b.Length = 11 AndAlso b(1) = &H50) Then
            Dim p As New PTZPosition
            Dim tmp As UInt32 = CUInt(b(5) + (CInt(b(4)) << 4) + (CInt(b(3)) << 8) + (CInt(b(2)) << 12))
            p.Pan = 0
            If (tmp > 32767) Then
                tmp = 65535 - tmp
                p.Pan = -(tmp / 32767)
            ElseIf (tmp > 0) Then
                p.Pan = tmp / 32767
            End If

            tmp = CUInt(b(9) + (CInt(b(8)) << 4) + (CInt(b(7)) << 8) + (CInt(b(6)) << 12))
            p.Tilt = 0
            If (tmp > 32767) Then
                tmp = 65535 - tmp
                p.Tilt = tmp / 32767
            ElseIf (tmp > 0) Then
                p.Tilt = -(tmp / 32767)
            End If

            'C->P: 81 09 04 47 FF
            b = New Byte() {&H82, &H1, &H81, &H9, &H4, &H47, &HFF}
            _S(b)

            'y0 50 0p 0p 0q 0q 0r 0r 0s 0s FF
            b = _ReadNextData(7)
            If (b IsNot Nothing AndAlso b.Length = 7) Then
                Dim z As UInt32 = CUInt(b(5) + (CInt(b(4)) << 4) + (CInt(b(3)) << 8) + (CInt(b(2)) << 12))
                p.Zoom = CSng(z / 32767)

                Return p
            End If 
        End If
        Return Nothing
    End Function

    Private Function _ReadNextData(ByVal len As Integer) As Byte()
        ' Runs 16 passes of 50 ms, so the wait is about 800 ms before Nothing is returned.
        For t As Integer = 800 To 50 Step -50
            System.Threading.Thread.Sleep(50)
            Dim ep As System.Net.IPEndPoint = Nothing
            While (True)
                Try
                    ' With the socket non-blocking, Receive throws when no datagram is waiting.
                    ' The catch treats that as "nothing yet" and sleeps again. Datagrams of any
                    ' other length are read and dropped.
                    Dim a As Byte() = m_UDPClient.Receive(ep)
                    If (a IsNot Nothing) Then
                        If (a.Length = len) Then
                            Return a
                        Else
                            Continue While
                        End If
                    Else
                        Exit While
                    End If
                Catch ex As Exception
                    Exit While
                End Try
            End While

        Next
        Return Nothing
    End Function

    Public Function IsConnected() As Boolean Implements PTZProvider.IPTZProvider2.IsConnected
        If (m_UDPClient IsNot Nothing) Then
            Return True
        End If
        Return False
    End Function

    Public Sub PanTilt(ByVal pt As PTZProvider.PanTiltCommand, ByVal panSpeed As Single, ByVal tiltSpeed As Single) Implements PTZProvider.IPTZProvider2.PanTilt

        ' Speed 1 gives 24 and 20. Values out of 0..255 make CByte throw below.
        Dim panSpeedValue As Integer = panSpeed * 24
        Dim tiltSpeedValue As Integer = tiltSpeed * 20 
        'PAN SPEED TILT SPEED     Y0=PAN direction Y1= TILT direction
        '81 01 06 01 VV WW XX YY FF
        'Values for VV and WW range from 1~18.   XX is 1 for pan left, 2 for pan right, and 3 for pan stop.
        'YY is 1 for tilt up, 2 for tilt down, and 3 for tilt stop. 

        'Describe the class of IPcontrollable vision camera. 
        'PAN SPEED 0x01~0x18(1-24) 
        'TILT SPEED 0x01~0x16(1-22)
        'PAN STOP 0x01 
        'PAN RIGHT 0x02 
        'PAN LEFT 0x03  
        'TILT UP 0x01 
        'TILT DOWN 0x02 
        'TILT STOP 0x03 
        'PAN STOP&TILT STOP 0x01(0000 0001) 
        'PAN LEFT&TILT UP 0x05(0000 0101) 
        'PAN LEFT&TILT STOP 0x07(0000 0111)  
        'PAN RIGHT&TILT UP 0x09(0000 1001) 
        'PAN RIGHT&TILT STOP0x0B(0000 1011) 
        'PAN STOP&TILT UP 0x0D(0000 1101) 
        'PAN STOP&TILT DOWN 0x0E(0000 1110) 
        'PAN RIGHT&TILT DOWN 0x0A(0000 1010) 
        'PAN LEFT&TILT DOWN 0x06(0000 0110)

        'Home 8x 01 06 04 FF
        'S:81 01 06 01 01 01 03 03 FF
        Dim b As Byte() = New Byte() {&H82, &H0, &H81, &H1, &H6, &H1, CByte(panSpeedValue), CByte(tiltSpeedValue), &H0, &H0, &HFF}
        Select Case pt
            Case PTZProvider.PanTiltCommand.Up
                b(8) = &H3
                b(9) = &H1
            Case PTZProvider.PanTiltCommand.Down
                b(8) = &H3
                b(9) = &H2
            Case PTZProvider.PanTiltCommand.Left
                b(8) = &H1
                b(9) = &H3
            Case PTZProvider.PanTiltCommand.Right
                b(8) = &H2
                b(9) = &H3
            Case PTZProvider.PanTiltCommand.UpRight
                b(8) = &H2
                b(9) = &H1
            Case PTZProvider.PanTiltCommand.UpLeft
                b(8) = &H1
                b(9) = &H1
            Case PTZProvider.PanTiltCommand.DownRight
                b(8) = &H2
                b(9) = &H2
            Case PTZProvider.PanTiltCommand.DownLeft
                b(8) = &H1
                b(9) = &H2
            Case PTZProvider.PanTiltCommand.Stop
                b(8) = &H3
                b(9) = &H3
            Case PTZProvider.PanTiltCommand.Home
                ' Home replaces the whole packet, so the speeds are not sent.
                b = New Byte() {&H82, &H0, &H81, &H1, &H6, &H4, &HFF}
        End Select
        _S(b)
         
    End Sub

    Public Sub Tally(ByVal preview As Boolean, ByVal output As Boolean) Implements PTZProvider.IPTZProvider2.Tally
         
    End Sub

    Public Sub Zoom(ByVal z As PTZProvider.ZoomCommand, ByVal speed As Single) Implements PTZProvider.IPTZProvider2.Zoom
        'C:   81 01 04 07 2p FF   Tele (Standard)
        '2p   Tele (variable) p=0(Low)~7(High)
        'S:   81 01 04 07 02 FF 

        'C: 81 01 04 07 3p FF   Wide (Standard)
        '3p   Wide (variable) p=0(Low)~7(High)
        'S:   81 01 04 07 33 FF 

        'C: 81 01 04 07 00 FF   Stop
        'S:   81 01 04 07 00 FF 


        If (z = PTZProvider.ZoomCommand.ZoomIn) Then
            Dim p() As Byte = New Byte() {&H82, &H0, &H81, &H1, &H4, &H7, &H20, &HFF}
            ' Speed 0..1 is scaled into the low digit 0~7. Speed 1 gives 27, and 0.5 gives 35.5,
            ' which rounds to 24.
            p(6) = p(6) + (speed * &H7)
            _S(p)
        ElseIf (z = PTZProvider.ZoomCommand.ZoomOut) Then
            Dim b() As Byte = New Byte() {&H82, &H0, &H81, &H1, &H4, &H7, &H30, &HFF}
            b(6) = b(6) + (speed * &H7)
            _S(b)
        ElseIf (z = PTZProvider.ZoomCommand.Stop) Then
            Dim c() As Byte = New Byte() {&H82, &H0, &H81, &H1, &H4, &H7, &H0, &HFF}
            _S(c)
        End If 
    End Sub

End Class
