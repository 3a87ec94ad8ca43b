' Drives a PTZ camera by sending VISCA byte packets as UDP datagrams, and implements the
' PTZProvider interfaces. Connect opens one connected UdpClient and sets it to non-blocking. It
' then proves the link by asking for the position. Every later command goes through _S on that
' shared client. PanTilt, Zoom, Focus and Tally only send packets, while GetPosition and
' _FillFocusZoom send an inquiry and poll _ReadNextData for a reply of the expected length.
' Positions are fractions scaled by 32767 into 16-bit values, carried as one nibble per byte.
' m_FocusManual, set by Focus, decides whether SetPosition2 also sends a focus value.
Imports System.Net
Imports System.Net.Sockets

Imports PTZProvider

<PTZProviderAttribute("PTZ Optics VISCA UDP", "IP Address", "x.x.x.x")> _
Public Class PTZOpticsProvider
    Implements IPTZProvider2

    ''' <summary>
    ''' Used whenever the connection string gives no positive port.
    ''' </summary>
    Private Const UDP_PORT As Integer = 1259

    Private m_UDPClient As UdpClient
    ''' <summary>
    ''' Set true by Focus(Manual) and false by Focus(Auto); SetPosition2 and ResetManualFocus read
    ''' it.
    ''' </summary>
    Private m_FocusManual As Boolean = False
    ''' <summary>
    ''' When True, SetPosition2 sends no pan/tilt packet and GetPosition asks only for zoom and
    ''' focus.
    ''' </summary>
    Private m_ZoomFocusOnly As Boolean = False

    ''' <summary>
    ''' Does nothing if a client already exists, so a second Connect keeps the first link.
    ''' </summary>
    Public Sub Connect(ByVal connection As String) Implements IPTZProvider.Connect
        If m_UDPClient Is Nothing Then

            ' Adding a scheme lets Uri parse a bare host or host:port string.
            If Not connection.ToLower().StartsWith("udp://") Then
                connection = "udp://" & connection
            End If

            Dim u = New Uri(connection)

            Dim port As Integer = UDP_PORT
            ' A string without a port yields a non-positive Uri.Port, so 1259 is kept.
            If u.Port > 0 Then
                port = u.Port
            End If
            ' Set only after the connect succeeds, so a failed Connect can be tried again.
            Dim client As New UdpClient()
            client.Connect(u.Host, port)
            m_UDPClient = client
            ' With a non-blocking socket, Receive in _ReadNextData throws instead of waiting when
            ' no reply has arrived, and that exception is how its poll loop moves on.
            m_UDPClient.Client.Blocking = False

            ' The position inquiry doubles as a link check, and a second try allows for one missed
            ' reply. On failure the field is cleared, so IsConnected reports false and Connect can
            ' run again.
            Dim ptzp = GetPosition()
            If ptzp Is Nothing Then
                ptzp = GetPosition()
                If ptzp Is Nothing Then
                    m_UDPClient.Close()
                    m_UDPClient = Nothing
                    Throw New PTZException("Could not connect to PTZ")
                End If
            End If
        End If
    End Sub
    Public Sub Disconnect() Implements IPTZProvider.Disconnect
        If Not m_UDPClient Is Nothing Then
            m_UDPClient.Close()
            m_UDPClient = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Speed is clamped to 0..1 and scaled to 0..7 for the low nibble of the Far/Near byte. CInt
    ''' rounds half to even, so speed 0.5 gives 3.5, then 4, and Far sends &amp;H24.
    ''' </summary>
    Public Sub Focus(ByVal f As FocusCommand, ByVal speed As Single) Implements IPTZProvider.Focus
        If speed < 0 Then
            speed = 0
        ElseIf speed > 1 Then
            speed = 1
        End If
        ' map to the 0-7 from 0:1
        Dim s As Integer = CInt(speed * 7)
        Dim b As Byte()
        Select Case f
            Case FocusCommand.Auto
                b = New Byte() {&H81, &H1, &H4, &H38, &H2, &HFF}
                _S(b)
                m_FocusManual = False
            Case FocusCommand.Manual
                b = New Byte() {&H81, &H1, &H4, &H38, &H3, &HFF}
                _S(b)
                m_FocusManual = True
            Case FocusCommand.Far
                b = New Byte() {&H81, &H1, &H4, &H8, CByte(&H20 + s), &HFF}
                _S(b)
            Case FocusCommand.Near
                b = New Byte() {&H81, &H1, &H4, &H8, CByte(&H30 + s), &HFF}
                _S(b)
            Case FocusCommand.Stop
                b = New Byte() {&H81, &H1, &H4, &H8, &H0, &HFF}
                _S(b)
        End Select

    End Sub
    ''' <summary>
    ''' Re-sends the manual focus packet when manual mode was last chosen. m_FocusManual stays true.
    ''' </summary>
    Private Sub ResetManualFocus()
        If m_FocusManual Then
            Focus(FocusCommand.Manual, 0)
        End If
    End Sub
    Public Sub SetPosition(ByVal p As PTZPosition) Implements IPTZProvider.SetPosition
        SetPosition2(p, 1.0, 1.0)
    End Sub

    ''' <summary>
    ''' Pan and tilt fractions become 16-bit values, with negatives stored as 65535 minus the
    ''' magnitude. Both are sent in one packet, followed by a second packet with zoom, which also
    ''' carries focus when manual focus is on.
    ''' </summary>
    Public Sub SetPosition2(ByVal p As PTZPosition, ByVal panTiltSpeed As Single, ByVal zoomSpeed As Single) Implements IPTZProvider2.SetPosition2

        Dim pan As UInteger = 0
        If p.Pan > 0 Then
            ' Example: Pan 0.5 gives 16383.5, which rounds to even as 16384 (&H4000).
            pan = CUInt(p.Pan * 32767)
        ElseIf p.Pan < 0 Then
            ' Example: Pan -0.5 gives 65535 - 16383.5 = 49151.5, which rounds to 49152 (&HC000).
            pan = CUInt(UShort.MaxValue + (p.Pan * 32767))
        End If


        Dim tilt As UInteger = 0
        If p.Tilt > 0 Then
            ' Tilt uses the opposite sign rule from pan: positive tilt takes the 65535-minus form,
            ' so Tilt 0.5 encodes as &HC000.
            tilt = CUInt(UShort.MaxValue - (p.Tilt * 32767))
        ElseIf p.Tilt < 0 Then
            tilt = CUInt(-p.Tilt * 32767)
        End If

        Dim b() As Byte = New Byte() {&H81, &H1, &H6, &H2, &H18, &H14, _
                                      &H0, 0, 0, 0, _
                                      0, 0, 0, 0, _
                                      &HFF}
        ' A zero speed becomes 0.1, which gives speed bytes CByte(2.4) = 2 and CByte(2.0) = 2
        ' rather than zero. A speed of 1 gives &H18 and &H14.
        If panTiltSpeed = 0 Then
            panTiltSpeed = 0.1
        End If
        b(4) = CByte(&H18 * panTiltSpeed)
        b(5) = CByte(&H14 * panTiltSpeed)
        ' Each 16-bit value is split into four bytes holding one nibble each, most significant
        ' first: &H4000 becomes 4, 0, 0, 0.
        b(9) = CByte((pan And &HF))
        b(8) = CByte(((pan >> 4) And &HF))
        b(7) = CByte(((pan >> 8) And &HF))
        b(6) = CByte(((pan >> 12) And &HF))
        b(13) = CByte((tilt And &HF))
        b(12) = CByte(((tilt >> 4) And &HF))
        b(11) = CByte(((tilt >> 8) And &HF))
        b(10) = CByte(((tilt >> 12) And &HF))
        If Not m_ZoomFocusOnly Then
            _S(b)
        End If

        ' Given that all the sub commands all need to be done individually
        ' there's no real point in passing a single package to send to _S()
        ' so just call it multiple times.

        Dim zoomValue As UInteger = CUInt(p.Zoom * 32767)
        b = New Byte() {&H81, &H1, &H4, &H47, &H0, &H0, _
                        &H0, 0, _
                        &HFF}

        b(7) = CByte((zoomValue And &HF))
        b(6) = CByte(((zoomValue >> 4) And &HF))
        b(5) = CByte(((zoomValue >> 8) And &HF))
        b(4) = CByte(((zoomValue >> 12) And &HF))

        ' In manual focus this longer packet replaces the zoom-only one and carries zoom nibbles
        ' in bytes 4..7 and focus nibbles in bytes 8..11.
        If m_FocusManual Then
            Dim focusValue = CUInt(p.Focus * 32767)

            b = New Byte() {&H81, &H1, &H4, &H47, &H0, &H0, _
                            &H0, 0, _
                            &H0, 0, _
                            &H0, 0, _
                            &HFF}

            b(7) = CByte((zoomValue And &HF))
            b(6) = CByte(((zoomValue >> 4) And &HF))
            b(5) = CByte(((zoomValue >> 8) And &HF))
            b(4) = CByte(((zoomValue >> 12) And &HF))

            b(11) = CByte((focusValue And &HF))
            b(10) = CByte(((focusValue >> 4) And &HF))
            b(9) = CByte(((focusValue >> 8) And &HF))
            b(8) = CByte(((focusValue >> 12) And &HF))
        End If
        ' Exactly one zoom packet goes out, either the short one or the zoom-plus-focus one.
        _S(b)
    End Sub
    ''' <summary>
    ''' Callers must connect first, because with no client this fails on the null field.
    ''' </summary>
    Private Sub _S(ByVal b() As Byte)
        m_UDPClient.Send(b, b.Length)
    End Sub
    ''' <summary>
    ''' Asks for zoom and then for focus, and each reply must be a 7-byte datagram. Returns False if
    ''' either is missing, in which case p may already hold the new Zoom but not Focus.
    ''' </summary>
    Private Function _FillFocusZoom(ByVal p As PTZPosition) As Boolean
        Dim b() As Byte
        ' zoom
        b = New Byte() {&H81, &H9, &H4, &H47, &HFF}
        _S(b)
        Dim rb = _ReadNextData(7)
        If Not rb Is Nothing AndAlso rb.Length = 7 Then
            ' Bytes 2..5 are treated as nibbles, most significant first: 04 00 00 00 gives &H4000
            ' = 16384, so Zoom is 16384/32767, about 0.5.
            Dim zoomValue As UInteger = CUInt(CInt(rb(5)) + (CInt(rb(4)) << 4) + (CInt(rb(3)) << 8) + (CInt(rb(2)) << 12))
            p.Zoom = zoomValue / 32767.0
            ' Focus
            b = New Byte() {&H81, &H9, &H4, &H48, &HFF}
            _S(b)
            rb = _ReadNextData(7)
            If Not rb Is Nothing AndAlso rb.Length = 7 Then
                Dim focusValue As UInteger = CUInt(CInt(rb(5)) + (CInt(rb(4)) << 4) + (CInt(rb(3)) << 8) + (CInt(rb(2)) << 12))
                p.Focus = focusValue / 32767.0
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns Nothing when any expected reply does not arrive within the polling window.
    ''' </summary>
    Public Function GetPosition() As PTZPosition Implements IPTZProvider2.GetPosition
        Dim b() As Byte
        Dim rb() As Byte

        If m_ZoomFocusOnly Then
            Dim p = New PTZPosition()
            If _FillFocusZoom(p) Then
                Return p
            End If
            Return Nothing
        Else

            b = New Byte() {&H81, &H9, &H6, &H12, &HFF}
            _S(b)
            rb = _ReadNextData(11)

            ' Only an 11-byte reply whose second byte is &H50 is accepted.
            If Not rb Is Nothing AndAlso rb.Length = 11 AndAlso rb(1) = &H50 Then
                Dim p = New PTZPosition()

                Dim pan As UInteger = CUInt(CInt(rb(5)) + (CInt(rb(4)) << 4) + (CInt(rb(3)) << 8) + (CInt(rb(2)) << 12))
                p.Pan = 0.0
                ' Values above 32767 are read as negative. For example, &HC000 = 49152 becomes
                ' 65535 - 49152 = 16383, so Pan is -16383/32767, about -0.49998.
                If pan > 32767 Then
                    pan = CUInt(UInt16.MaxValue - pan)
                    p.Pan = -(pan / 32767.0)
                ElseIf pan > 0 Then
                    p.Pan = (pan / 32767.0)
                End If
                ' tilt
                Dim tilt As UInteger = CUInt(CInt(rb(9)) + (CInt(rb(8)) << 4) + (CInt(rb(7)) << 8) + (CInt(rb(6)) << 12))

                p.Tilt = 0.0
                ' Mirrors the tilt encoding in SetPosition2: values above 32767 become positive
                ' tilt, and smaller nonzero values become negative tilt.
                If tilt > 32767 Then
                    tilt = CUInt(UInt16.MaxValue - tilt)
                    p.Tilt = (tilt / 32767.0)
                ElseIf tilt > 0 Then
                    p.Tilt = -(tilt / 32767.0)
                End If

                If _FillFocusZoom(p) Then
                    Return p
                End If
            End If
            Return Nothing
        End If

    End Function
    ''' <summary>
    ''' Makes 16 rounds, with the counter going from 800 down to 50, and sleeps 50 ms before each
    ''' round, so it waits about 800 ms at most. Each round drains queued datagrams until Receive
    ''' throws for lack of data, then sleeps again.
    ''' </summary>
    Private Function _ReadNextData(ByVal len As Integer) As Byte()
        For i As Integer = 800 To 50 Step -50
            System.Threading.Thread.Sleep(50)


            Dim ep As IPEndPoint = Nothing
            While True
                Try
                    Dim b() As Byte
                    b = m_UDPClient.Receive(ep)
                    If Not b Is Nothing Then
                        ' Datagrams of other lengths, such as replies to earlier commands, are
                        ' discarded so that only a reply of the requested size is returned.
                        If b.Length <> len Then
                            Continue While
                        End If
                        Return b
                    End If
                    Exit While
                Catch e As Exception
                    Exit While
                End Try
            End While
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reflects only that a client exists. UDP keeps no session, so this does not confirm that the
    ''' camera is still reachable.
    ''' </summary>
    Public Function IsConnected() As Boolean Implements IPTZProvider.IsConnected
        If Not m_UDPClient Is Nothing Then
            Return True
        End If
        Return False
    End Function

    Public Sub PanTilt(ByVal pt As PanTiltCommand, ByVal panSpeed As Single, ByVal tiltSpeed As Single) Implements IPTZProvider.PanTilt
        ' Speeds are fractions of the maximums: panSpeed 0.5 gives CInt(12.0) = 12 and tiltSpeed
        ' 0.5 gives 10.
        Dim ps As Integer = CInt(panSpeed * &H18) ' 0x18 is the H speed max
        Dim ts As Integer = CInt(tiltSpeed * &H14) ' 0x14 is the V speed max

        Dim b() As Byte = New Byte() {&H81, &H1, &H6, &H1, CByte(ps), CByte(ts), &H0, &H0, &HFF}

        Select Case pt
            Case PanTiltCommand.UpLeft
                '8x 01 06 01 VV WW 01 01 FF
                b(6) = &H1
                b(7) = &H1
            Case PanTiltCommand.Up
                '8x 01 06 01 VV WW 03 01 FF
                b(6) = &H3
                b(7) = &H1
            Case PanTiltCommand.UpRight
                '8x 01 06 01 VV WW 02 01 FF
                b(6) = &H2
                b(7) = &H1
            Case PanTiltCommand.Left
                '8x 01 06 01 VV WW 01 03 FF
                b(6) = &H1
                b(7) = &H3
            Case PanTiltCommand.Right
                '8x 01 06 01 VV WW 02 03 FF
                b(6) = &H2
                b(7) = &H3
            Case PanTiltCommand.DownLeft
                '8x 01 06 01 VV WW 01 02 FF
                b(6) = &H1
                b(7) = &H2
            Case PanTiltCommand.Down
                '8x 01 06 01 VV WW 03 02 FF
                b(6) = &H3
                b(7) = &H2
            Case PanTiltCommand.DownRight
                '8x 01 06 01 VV WW 02 02 FF
                b(6) = &H2
                b(7) = &H2
            Case PanTiltCommand.Stop
                '8x 01 06 01 VV WW 03 03 FF
                b(6) = &H3
                b(7) = &H3
            ' Home sends a shorter packet, so the speed bytes are dropped.
            Case PanTiltCommand.Home
                '8x 01 06 04 FF
                b = New Byte() {&H81, &H1, &H6, &H4, &HFF}
        End Select
        _S(b)

        ' After Home, manual focus mode is sent again if it was active.
        If pt = PanTiltCommand.Home Then
            '8x 01 06 04 FF
            ResetManualFocus()
        End If

    End Sub

    ''' <summary>
    ''' Output takes precedence: with both flags true, leds is &amp;H2. With neither flag set, it
    ''' stays &amp;H3.
    ''' </summary>
    Public Sub Tally(ByVal preview As Boolean, ByVal output As Boolean) Implements IPTZProvider.Tally
        Dim leds As Byte = &H3
        If preview Then
            leds = &H1
        End If
        If output Then
            leds = &H2
        End If
        Dim b() As Byte = New Byte() {&H81, &HA, &H2, &H2, leds, &HFF}
        _S(b)
    End Sub

    ''' <summary>
    ''' The speed fraction is scaled by 7 and added to the low nibble. Speed 0.5 gives &amp;H20 +
    ''' 3.5, which CByte rounds to &amp;H24. Any other ZoomCommand value sends nothing.
    ''' </summary>
    Public Sub Zoom(ByVal z As ZoomCommand, ByVal speed As Single) Implements IPTZProvider.Zoom
        If z = ZoomCommand.Tele Then
            '8x 01 04 07 2p FF
            Dim b() As Byte = New Byte() {&H81, &H1, &H4, &H7, &H20, &HFF}
            b(4) = CByte(b(4) + (speed * 7))

            _S(b)
        ElseIf z = ZoomCommand.Wide Then
            '8x 01 04 07 3p FF
            Dim b() As Byte = New Byte() {&H81, &H1, &H4, &H7, &H30, &HFF}
            b(4) = CByte(b(4) + (speed * 7))

            _S(b)
        ElseIf z = ZoomCommand.Stop Then
            Dim b() As Byte = New Byte() {&H81, &H1, &H4, &H7, &H0, &HFF}
            _S(b)
        End If
    End Sub

End Class
