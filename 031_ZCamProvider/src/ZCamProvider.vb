Imports PTZProvider
Imports System.Net
Imports System.Net.Sockets

<PTZProvider.PTZProviderAttribute("PTZ Optics ZCAM", "IP Address", "x.x.x.x")>
Public Class ZCamProvider
    Implements PTZProvider.IPTZProvider2

    Private Const UDP_PORT As Integer = 1259
    Private m_UDPClient As UdpClient

    Private m_FocusManual As Boolean = False
    Private m_ZoomFocusOnly As Boolean = True

    Public Sub Connect(ByVal connection As String) Implements PTZProvider.IPTZProvider.Connect
        ' An existing client is kept, so a second Connect with another address has no effect until
        ' Disconnect.
        If m_UDPClient IsNot Nothing Then Return

        ' The scheme is added so Uri can parse a bare host or host:port.
        If Not connection.ToLower.StartsWith("udp://") Then
            connection = "udp://" & connection
        End If

        Dim u As New Uri(connection)

        Dim port As Integer = UDP_PORT
        ' With no port in the string Uri reports a non-positive port, and 1259 is used.
        If u.Port > 0 Then port = u.Port
        ' Set only after the connect succeeds, so a failed Connect can be tried again.
        Dim client As New UdpClient
        client.Connect(u.Host, port)
        m_UDPClient = client
        ' Non-blocking mode keeps _ReadNextData from hanging on Receive when the camera never
        ' answers.
        m_UDPClient.Client.Blocking = False

        ' Two position reads are tried before the connection is treated as failed. On failure the
        ' client is cleared so IsConnected is False and Connect can be called again.
        Dim r = GetPosition()
        If r Is Nothing Then
            r = GetPosition()
            If r Is Nothing Then
                m_UDPClient = Nothing
                Throw New PTZProvider.PTZException("Could not connect to PTZ")
            End If
        End If
    End Sub

    Public Sub Disconnect() Implements PTZProvider.IPTZProvider.Disconnect
        If m_UDPClient IsNot Nothing Then
            m_UDPClient.Close()
            m_UDPClient = Nothing
        End If
    End Sub

    Public Sub Focus(ByVal f As PTZProvider.FocusCommand, ByVal speed As Single) Implements PTZProvider.IPTZProvider.Focus
    End Sub

    Public Sub SetPosition(ByVal p As PTZProvider.PTZPosition) Implements PTZProvider.IPTZProvider.SetPosition
        SetPosition2(p, 1.0, 1.0)
    End Sub

    Public Sub SetPosition2(ByVal p As PTZProvider.PTZPosition, ByVal panTiltSpeed As Single, ByVal zoomSpeed As Single) Implements PTZProvider.IPTZProvider2.SetPosition2
        'Convert the pan and tilt to ZCAM values
        'Note Flash is convert not C interface!!! (all values max 15 hmm)

        'Do pan first. 
        Dim pan_loc As UInt32 = 0
        If (p.Pan > 0) Then
            ' Pan 0..1 maps to 0..0x7FFF and -1..0 counts down from 0xFFFF. For example, 0.25
            ' gives 0x2000 and -0.25 gives 0xDFFF.
            pan_loc = CUInt(p.Pan * &H7FFF)
        Else
            If (p.Pan < 0) Then
                pan_loc = CUInt(&HFFFF + p.Pan * &H7FFF)
            End If
        End If

        'tilt is from 8000 to FFFF on the up to 8000FFFF down (i think)
        Dim tilt_loc As UInt32 = 0
        If (p.Tilt > 0) Then
            ' Tilt is the reverse of pan: positive tilt lands in the upper half (0x8000..0xFFFF)
            ' and negative tilt in the lower half. GetPosition undoes this same mapping.
            tilt_loc = CUInt(&HFFFF - p.Tilt * &H7FFF)
        Else
            If (p.Tilt < 0) Then
                tilt_loc = CUInt(-p.Tilt * &H7FFF)
            End If
        End If

        Dim b() As Byte
        b = New Byte() {&H81, &H1, &H6, &H2, &H18, &H14, 0, 0, 0, 0, 0, 0, 0, 0, &HFF}

        ' (See VISCA_Absolute_Position on page 35)
        If (panTiltSpeed = 0) Then
            ' Zero speed becomes 0.1, so speed bytes 0x18*0.1 and 0x14*0.1 both round to 2 rather
            ' than 0.
            panTiltSpeed = 0.1
        End If
        b(4) = CByte(&H18 * panTiltSpeed)
        b(5) = CByte(&H14 * panTiltSpeed)
        '           The first byte which follows the Addr  & Block fields
        '           indictes the Pan's increment value.
        '
        '           The second byte which follows the Addr  & Block fields
        '           indictes the Tilt's increment value.
        '
        '           The next four bytes (Ex:If Pan's valud preceeds the Tilt's) 
        '           indicate the pan's absolute position.
        '           NOTE: The valued range from (0h - 0xffff)
        b(9) = (pan_loc And &HF)
        ' Each 16-bit position is split into four bytes holding one nibble each, most significant
        ' first, so 0x2000 becomes 02 00 00 00.
        b(8) = (pan_loc >> 4) And &HF
        b(7) = (pan_loc >> 8) And &HF
        b(6) = (pan_loc >> 12) And &HF
        '           The 5 byte indicates the tilt's absolute position.
        '           NOTE: The valued range from (0h - 0xffff)
        '            
        b(13) = (tilt_loc And &HF)
        b(12) = (tilt_loc >> 4) And &HF
        b(11) = (tilt_loc >> 8) And &HF
        b(10) = (tilt_loc >> 12) And &HF
        ' While m_ZoomFocusOnly is set, the absolute pan/tilt packet is built but not sent, so
        ' only zoom (and focus) move.
        If Not m_ZoomFocusOnly Then
            _S(b)
        End If


        ' (See VISCA_Zoom_Direct on page 56)
        '8 x 01 04 47 00 00 p q 0 z z z z FF

        ' 0 z z z z corresponds to the zoom position.
        ' For example, a request to move the zoon to 0x999 would be:
        ' 80 01 04 47 00 00 09 09 0F 09 09 FF


        Dim zoom_loc As UInt32

        ' zoom and focus should be 0 to 7FFF

        Dim zoom_val As Single = p.Zoom

        ' Zoom 1.0 gives 0x7FFF, sent as 07 0F 0F 0F.
        zoom_loc = CUInt(zoom_val * &H7FFF)
        b = New Byte() {&H81, &H1, &H4, &H47, 0, 0, 0, 0, &HFF}

        ' Fill in the location for the zoom
        b(7) = (zoom_loc And &HF)
        b(6) = (zoom_loc >> 4) And &HF
        b(5) = (zoom_loc >> 8) And &HF
        b(4) = (zoom_loc >> 12) And &HF
        _S(b)

        ' (See VISCA_SPECIAL_PT_Focus_Direct on page 63)
        '8 x 01 04 48 0 0 0 0 FF
        ' for focus to 0
        ' 0z z z z specifies focus location. NOTE: 0 is normally FFFF and Infinity.

        If (m_FocusManual) Then

            Dim focus_loc As UInt32
            ' zoom and focus should be 0 to 7FFF
            Dim focus_val As Single = p.Focus

            focus_loc = CUInt(focus_val * &H7FFF)

            b = New Byte() {&H81, &H1, &H4, &H48, 0, 0, 0, 0, &HFF}
            ' Fill in the location for the focus
            b(7) = (focus_loc And &HF)
            b(6) = (focus_loc >> 4) And &HF
            b(5) = (focus_loc >> 8) And &HF
            b(4) = (focus_loc >> 12) And &HF
            _S(b)
        End If



    End Sub


    Private Sub _S(ByVal b() As Byte)
        m_UDPClient.Send(b, b.Length)
    End Sub

    Private Function _FillFocusZoom(ByVal p As PTZProvider.PTZPosition) As Boolean
        ' Read zoom (see VISCA_Status_Zoom_Position_Inquiry on page 100)
        Dim b() As Byte = New Byte() {&H81, &H9, &H4, &H47, &HFF}
        _S(b)

        Dim response() As Byte = _ReadNextData(7)

        ' The reply holds the four position nibbles at bytes 2..5. 0x7FFF reads back as 1.0.
        If (response IsNot Nothing AndAlso response.Length = 7) Then
            Dim zoom_loc As UInt32 = CInt(response(5)) + (CInt(response(4)) << 4) + (CInt(response(3)) << 8) + (CInt(response(2)) << 12)
            p.Zoom = CSng(zoom_loc / &H7FFF)

            ' Get focus (See VISCA_Status_Focus_Position_Inquiry on page 100)
            b = New Byte() {&H81, &H9, &H4, &H48, &HFF}
            _S(b)
            response = _ReadNextData(7)
            If (response IsNot Nothing AndAlso response.Length = 7) Then
                Dim focus_loc As UInt32 = CInt(response(5)) + (CInt(response(4)) << 4) + (CInt(response(3)) << 8) + (CInt(response(2)) << 12)
                p.Focus = CSng(focus_loc / &H7FFF)
                Return True
            End If
        End If

        ' False if either reply is missing; zoom may already have been written into p.
        Return False
    End Function

    Public Function GetPosition() As PTZProvider.PTZPosition Implements PTZProvider.IPTZProvider.GetPosition

        ' In zoom/focus-only mode pan and tilt are never queried and stay at their defaults.
        If (m_ZoomFocusOnly) Then
            Dim z As New PTZProvider.PTZPosition

            If (_FillFocusZoom(z)) Then
                Return z
            Else
                Return Nothing
            End If
        End If

        ' Ask for pan and tilt (See VISCA_Pan-tiltDrive_Position_Inquiry on page 98)
        Dim b() As Byte = New Byte() {&H81, &H9, &H6, &H12, &HFF}
        _S(b)

        Dim response() As Byte = _ReadNextData(11)

        ' Byte 1 must be 0x50 before pan and tilt are decoded from bytes 2..9.
        If (response IsNot Nothing AndAlso response.Length = 11 AndAlso response(1) = &H50) Then
            Dim p As PTZProvider.PTZPosition = New PTZProvider.PTZPosition()

            'Convert pan to -1,1 
            Dim pan_loc As UInt32 = CInt(response(5)) + (CInt(response(4)) << 4) + (CInt(response(3)) << 8) + (CInt(response(2)) << 12)

            p.Pan = 0.0

            ' Values above 0x7FFF are negative pan. For example, 0xDFFF gives 0xFFFF-0xDFFF =
            ' 0x2000, which is -0.25.
            If (pan_loc > &H7FFF) Then
                pan_loc = &HFFFF - pan_loc
                p.Pan = CSng(-(pan_loc / &H7FFF))
            Else
                If (pan_loc > 0) Then
                    p.Pan = CSng(pan_loc / &H7FFF)
                End If
            End If


            'Convert tilt to a range -1, 1
            'unpack tilt
            Dim tilt_loc As UInt32 = CInt(response(9)) + (CInt(response(8)) << 4) + (CInt(response(7)) << 8) + (CInt(response(6)) << 12)

            'tilt is from 7FFF to 0000 on the up  8000 FFFF down 
            p.Tilt = 0.0
            If (tilt_loc > &H7FFF) Then
                'tilt down now subtrace the negative
                tilt_loc = &HFFFF - tilt_loc
                p.Tilt = CSng(tilt_loc / &H7FFF)
            Else
                If (tilt_loc > 0) Then
                    p.Tilt = CSng(-(tilt_loc / &H7FFF))
                End If
            End If


            If (_FillFocusZoom(p)) Then
                Return p
            Else
                Return Nothing
            End If
        End If

        Return Nothing
    End Function

    ' Returns nothing if failure

    Private Function _ReadNextData(ByVal len As Integer) As Byte()
        ' The budget is spent in 50 ms sleeps, about 16 polls or 800 ms in all.
        Dim delay As Integer = 800
        While (delay > 0)

            'Do some looping to wait for the PTZ to return a response
            System.Threading.Thread.Sleep(50)
            Dim result As Byte() = Nothing
            Dim remoteEP As IPEndPoint = Nothing
            ' Drains every queued datagram and keeps only one of the expected length, so shorter
            ' replies such as acknowledgements are skipped.
            While True
                Try
                    result = m_UDPClient.Receive(remoteEP)
                    If (result IsNot Nothing) Then
                        If (result.Length = len) Then
                            Return result
                        End If
                    Else
                        Exit While
                    End If
                Catch e As System.Exception
                    ' With the socket non-blocking, Receive throws when nothing is queued. That
                    ' ends this drain and goes back to sleeping.
                    Exit While
                End Try
            End While
            delay -= 50
        End While

        Return Nothing
    End Function

    Public Function IsConnected() As Boolean Implements PTZProvider.IPTZProvider.IsConnected
        ' This reports only that a socket exists, not that the camera still answers.
        If m_UDPClient IsNot Nothing Then Return True
        Return False
    End Function

    ''' <summary>
    ''' A pan/tilt command, the speed is 0x01-0x18 (so panSpeed ranges 0-1) and the tilt is 0x01-0x14
    ''' </summary>
    Public Sub PanTilt(ByVal pt As PTZProvider.PanTiltCommand, ByVal panSpeed As Single, ByVal tiltSpeed As Single) Implements PTZProvider.IPTZProvider.PanTilt


        Dim b() As Byte

        ' Convert speed to visca speed values
        Dim panValue = CInt(panSpeed * &H18)
        ' Speeds 0..1 scale to 0..0x18 for pan and 0..0x14 for tilt. For example, 0.5 gives 0x0C
        ' and 0x0A.
        Dim tiltValue = CInt(tiltSpeed * &H14)

        ' See VISCA_Pan-tiltDrive on page 23
        b = New Byte() {&H81, &H1, &H6, &H1, CByte(panValue), CByte(tiltValue), &H0, &H0, &HFF}
        ' b(6) and b(7) carry the direction pair; 3 in both is the None (stop) case.
        Select Case pt
            Case PTZProvider.PanTiltCommand.Left
                b(6) = &H1
                b(7) = &H3
            Case PTZProvider.PanTiltCommand.Right
                b(6) = &H2
                b(7) = &H3
            Case PTZProvider.PanTiltCommand.Up
                b(6) = &H3
                b(7) = &H1
            Case PTZProvider.PanTiltCommand.Down
                b(6) = &H3
                b(7) = &H2
            Case PTZProvider.PanTiltCommand.UpLeft
                b(6) = &H1
                b(7) = &H1
            Case PTZProvider.PanTiltCommand.UpRight
                b(6) = &H2
                b(7) = &H1
            Case PTZProvider.PanTiltCommand.DownLeft
                b(6) = &H1
                b(7) = &H2
            Case PTZProvider.PanTiltCommand.DownRight
                b(6) = &H2
                b(7) = &H2
            Case PTZProvider.PanTiltCommand.None
                b(6) = &H3
                b(7) = &H3
            Case PTZProvider.PanTiltCommand.Home
                ' Home
                ' (See VISCA_Home on page 23)
                b = New Byte() {&H81, &H1, &H6, &H4, &HFF}
        End Select

        _S(b)
    End Sub


    Public Sub Tally(ByVal preview As Boolean, ByVal output As Boolean) Implements PTZProvider.IPTZProvider.Tally

    End Sub

    Public Sub Zoom(ByVal z As PTZProvider.ZoomCommand, ByVal speed As Single) Implements PTZProvider.IPTZProvider.Zoom

        Dim b, b2, b3 As Byte()
        If z = PTZProvider.ZoomCommand.ZoomIn Then
            ' Zoom in one unit
            ' (See VISCA_Zoom_Tele_Standard on page 23)

            b = New Byte() {&H81, &H1, &H4, &H7, &H20, &HFF}
            ' Speed 0..1 is added to the low nibble of 0x20 (in) or 0x30 (out). Speed 1 gives
            ' 0x27, and 0.5 rounds 3.5 to 4, giving 0x24.
            b(4) += speed * 7
            _S(b)
        ElseIf z = PTZProvider.ZoomCommand.ZoomOut Then
            b2 = New Byte() {&H81, &H1, &H4, &H7, &H30, &HFF}
            b2(4) += speed * 7
            _S(b2)
            ' Zoom out one unit
            ' (See VISCA_Zoom_Wide_Standard on page 23)
        ElseIf z = PTZProvider.ZoomCommand.None Then
            ' Stop zoom
            ' (See VISCA_Zoom_Stop on page 23)
            b3 = New Byte() {&H81, &H1, &H4, &H7, &H0, &HFF}
            _S(b3)
        End If
    End Sub

End Class
