' Controls a network PTZ camera over HTTP by sending GET requests to CGI pages under a "command/"
' base path and parsing each reply as a query string. Connect builds that base URL and then calls
' GetPosition, which reads the current absolute pan, tilt and zoom and also stores the axis ranges
' and maximum velocities that the other methods rely on. RangeValue converts between the camera's
' hex position strings and normalized floats. SetPosition does nothing until a GetPosition has
' stored the ranges, and PanTilt and Zoom scale a speed fraction by the stored maximum velocity.
Imports PTZProvider
Imports System.Text


<PTZProviderAttribute("Sony CGI PTZ", "Web Address", "http://x.x.x.x")> _
Public Class SonyCGIPTZProvider
    Implements IPTZProvider

    ''' <summary>
    ''' Holds one axis's bounds, parsed from a "min,max" hex pair. Extended marks five-digit
    ''' (20-bit) values as opposed to four-digit 16-bit ones.
    ''' </summary>
    Private Class RangeValue
        Private m_Extended As Boolean = False
        Private m_Min As Integer = 0
        Private m_Max As Integer = 0

        Public ReadOnly Property Min() As Integer
            Get
                Return m_Min
            End Get
        End Property

        Public ReadOnly Property Max() As Integer
            Get
                Return m_Max
            End Get
        End Property

        Public ReadOnly Property Extended() As Boolean
            Get
                Return m_Extended
            End Get
        End Property

        Public Sub New(ByVal value As String)
            Dim range As String() = value.Split(","c)
            ' If either bound has five characters, the whole axis uses the extended format.
            If range(0).Length = 5 Or range(1).Length = 5 Then
                m_Extended = True
            End If
            If m_Extended Then
                ' Appending three zeros and shifting right 12 sign-extends a 20-bit value. For
                ' example, "f0000" becomes 0xF0000000, which is negative as an Int32, and the
                ' arithmetic shift gives -65536.
                m_Min = Convert.ToInt32(range(0) & "000", &H10) >> 12
                m_Max = Convert.ToInt32(range(1) & "000", &H10) >> 12
            Else
                ' ToInt16 in base 16 reads four hex digits as a signed value, so "ff00" becomes
                ' -256.
                m_Min = Convert.ToInt16(range(0), &H10)
                m_Max = Convert.ToInt16(range(1), &H10)
            End If
        End Sub

        ''' <summary>
        ''' Normalizes a raw position: positives are divided by Max and negatives by -Min. With
        ''' bounds -2000 and 2000, a raw 1000 gives 0.5 and a raw -500 gives -0.25.
        ''' </summary>
        Public Function GetFloat(ByVal szValue As String) As Single
            Dim val As Integer = 0
            If m_Extended Then
                val = Convert.ToInt32(szValue & "000", &H10) >> 12
            Else
                val = Convert.ToInt16(szValue, &H10)
            End If
            Dim pos As Single = val
            If pos > 0 Then
                pos /= m_Max
            ElseIf pos < 0 Then
                pos /= -m_Min
            Else
                pos = 0.0
            End If
            Return pos
        End Function

        ''' <summary>
        ''' Reverses GetFloat, then clamps the result to Min..Max so inputs beyond ±1 saturate. With
        ''' Max 2000, an input of 0.5 becomes 1000, which is written as "03e8".
        ''' </summary>
        Public Function GetString(ByVal value As Single) As String
            If value < 0 Then
                value *= -m_Min
            ElseIf value > 0 Then
                value *= m_Max
            Else
                ' Zero is sent as an unpadded "0" rather than a four- or five-digit field.
                Return CStr(0)
            End If
            If value > m_Max Then
                value = m_Max
            End If
            If value < m_Min Then
                value = m_Min
            End If
            If m_Extended Then
                ' CInt rounds. Shifting left 12 and keeping the first five of eight hex digits
                ' gives 20-bit two's complement, so -65536 becomes "f0000".
                Dim newValue As Integer = CInt(value)
                newValue <<= 12
                Return newValue.ToString("X8").Substring(0, 5).ToLower
            Else
                ' CShort of a negative value formats as four-digit two's complement, so -256
                ' becomes "ff00".
                Return CShort(value).ToString("X4").ToLower
            End If
        End Function

    End Class

    Private m_Client As WebClientEx
    ''' <summary>
    ''' The base URL ends in "command/", and the CGI page names are appended to it.
    ''' </summary>
    Private m_URL As String

    Private Const cgi_inquiry As String = "inquiry.cgi"
    Private Const cgi_ptzf As String = "ptzf.cgi"

    Private m_PanRange As RangeValue
    Private m_TiltRange As RangeValue
    Private m_ZoomRange As RangeValue

    ''' <summary>
    ''' These defaults apply until a successful GetPosition overwrites them with the camera's
    ''' reported velocities.
    ''' </summary>
    Private m_PanTiltMaxVelocity As Single = 24
    Private m_ZoomMaxVelocity As Single = 8

    Private m_Connected As Boolean = False


    Public Sub Connect(ByVal connection As String) Implements IPTZProvider.Connect
        ' This only runs while not connected, so calling it again after a successful connect is a no-op.
        If Not m_Connected Then
            If Not connection.ToLower.StartsWith("http://") Then
                connection = "http://" & connection
            End If
            Dim uri As New Uri(connection)
            m_Client = New WebClientEx(2000)
            m_URL = uri.ToString & "command/"
            ' The position inquiry serves as the connectivity test and also loads the ranges.
            ' Errors thrown by the web client propagate as they are rather than as PTZException.
            Dim x As PTZPosition = GetPosition()
            If x Is Nothing Then
                Throw New PTZException("Could not connect to PTZ")
            End If
            m_Connected = True
        End If
    End Sub

    ''' <summary>
    ''' Requests need the client, so after this call Connect must run again before any command is
    ''' sent.
    ''' </summary>
    Public Sub Disconnect() Implements IPTZProvider.Disconnect
        m_Connected = False
        m_Client = Nothing
    End Sub

    ''' <summary>
    ''' Focus requests are accepted but send nothing.
    ''' </summary>
    Public Sub Focus(ByVal f As FocusCommand, ByVal speed As Single) Implements IPTZProvider.Focus

    End Sub

    ''' <summary>
    ''' A null collection makes this a GET; otherwise the values are posted. Every caller here
    ''' passes Nothing and puts its parameters in the page string. The reply is decoded as UTF-8 and
    ''' parsed as key=value pairs.
    ''' </summary>
    Private Function _Cmd(ByVal page As String, ByVal n As Specialized.NameValueCollection) As Specialized.NameValueCollection
        Dim szURL As String = m_URL & page
        Dim b() As Byte = Nothing

        If n Is Nothing Then
            b = m_Client.DownloadData(szURL)
        Else
            b = m_Client.UploadValues(szURL, n)
        End If

        Return System.Web.HttpUtility.ParseQueryString(Encoding.UTF8.GetString(b))
    End Function

    Public Function GetPosition() As PTZPosition Implements IPTZProvider.GetPosition
        Dim result As Specialized.NameValueCollection = _Cmd(cgi_inquiry & "?inq=ptzf", Nothing)
        Dim szPTZF As String = ""
        Dim szPantiltMaxVelocity As String = ""
        Dim szZoomMaxVelocity As String = ""
        Dim p As New PTZPosition

        szPTZF = result("AbsolutePTZF")
        Dim szPanRange As String = result("PanMovementRange")
        Dim szTiltRange As String = result("TiltMovementRange")
        Dim szZoomRange As String = result("ZoomMovementRange")
        szPantiltMaxVelocity = result("PanTiltMaxVelocity")
        szZoomMaxVelocity = result("ZoomMaxVelocity")
        ' Only the position and the three ranges are checked. If any of them is empty, Nothing is
        ' returned and the stored ranges stay unchanged.
        If Not String.IsNullOrEmpty(szPTZF) And Not String.IsNullOrEmpty(szPanRange) And Not String.IsNullOrEmpty(szTiltRange) And Not String.IsNullOrEmpty(szZoomRange) Then
            ' The first three comma-separated fields are pan, tilt and zoom; any later fields are
            ' not read.
            Dim arrPos() As String = szPTZF.Split(","c)
            m_PanRange = New RangeValue(szPanRange)
            m_TiltRange = New RangeValue(szTiltRange)
            m_ZoomRange = New RangeValue(szZoomRange)

            m_PanTiltMaxVelocity = CSng(szPantiltMaxVelocity)
            m_ZoomMaxVelocity = CSng(szZoomMaxVelocity)

            p.Pan = m_PanRange.GetFloat(arrPos(0))
            p.Tilt = m_TiltRange.GetFloat(arrPos(1))
            p.Zoom = m_ZoomRange.GetFloat(arrPos(2))
            Return p
        End If

        Return Nothing
    End Function

    Public Function IsConnected() As Boolean Implements IPTZProvider.IsConnected
        Return m_Connected
    End Function

    Public Sub PanTilt(ByVal pt As PanTiltCommand, ByVal panSpeed As Single, ByVal tiltSpeed As Single) Implements IPTZProvider.PanTilt
        ' The fields are joined as direction, speed, "Image1". For example, Up at tiltSpeed 0.5
        ' with the default maximum of 24 sends "Move=up,12,Image1".
        Dim p(2) As String
        p(2) = "Image1"

        Select Case pt
            Case PanTiltCommand.Up
                p(0) = "up"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.Down
                p(0) = "down"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            ' The diagonal moves scale only tiltSpeed; panSpeed is used just for Left and Right.
            Case PanTiltCommand.DownLeft
                p(0) = "down-left"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.DownRight
                p(0) = "down-right"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.Left
                p(0) = "left"
                p(1) = CStr(CInt(panSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.Right
                p(0) = "right"
                p(1) = CStr(CInt(panSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.Stop
                p(0) = "stop"
                p(1) = "pantilt"
            Case PanTiltCommand.UpLeft
                p(0) = "up-left"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.UpRight
                p(0) = "up-right"
                p(1) = CStr(CInt(tiltSpeed * m_PanTiltMaxVelocity))
            Case PanTiltCommand.Home
                ' Hands a freshly constructed PTZPosition to SetPosition and returns without
                ' sending a Move.
                Me.SetPosition(New PTZPosition)
                Exit Sub
        End Select
        Dim result As Specialized.NameValueCollection
        ' A command value not matched above leaves p(0) empty, so no request is made.
        If Not String.IsNullOrEmpty(p(0)) Then
            result = _Cmd(cgi_ptzf & "?Move=" & String.Join(",", p), Nothing)
        End If
    End Sub

    Public Sub Zoom(ByVal z As ZoomCommand, ByVal speed As Single) Implements IPTZProvider.Zoom
        ' Uses the same Move format as PanTilt. ZoomIn at speed 1 with the default maximum of 8
        ' sends "Move=tele,8,Image1".
        Dim p(2) As String
        p(2) = "Image1"

        Select Case z
            Case ZoomCommand.ZoomIn
                p(0) = "tele"
                p(1) = CStr(CInt(speed * m_ZoomMaxVelocity))
            Case ZoomCommand.ZoomOut
                p(0) = "wide"
                p(1) = CStr(CInt(speed * m_ZoomMaxVelocity))
            Case ZoomCommand.StopZoom
                p(0) = "stop"
                p(1) = "zoom"
        End Select
        If Not String.IsNullOrEmpty(p(0)) Then
            Dim result As Specialized.NameValueCollection = _Cmd(cgi_ptzf & "?Move=" & String.Join(",", p), Nothing)
        End If
    End Sub

    Public Sub SetPosition(ByVal p As PTZPosition) Implements IPTZProvider.SetPosition
        ' The ranges exist only after a GetPosition that returned a position, so before that this
        ' call silently does nothing.
        If m_PanRange Is Nothing Then
            Exit Sub
        End If

        Dim position(2) As String
        position(0) = m_PanRange.GetString(p.Pan)
        position(1) = m_TiltRange.GetString(p.Tilt)
        position(2) = m_ZoomRange.GetString(p.Zoom)

        ' With pan at 0.5 of a 2000 maximum and tilt and zoom at zero, this sends
        ' "AbsolutePTZF=03e8,0,0".
        Dim result As Specialized.NameValueCollection = _Cmd(cgi_ptzf & "?AbsolutePTZF=" & String.Join(",", position), Nothing)

    End Sub

    ''' <summary>
    ''' Tally changes are accepted but send nothing to the camera.
    ''' </summary>
    Public Sub Tally(ByVal preview As Boolean, ByVal output As Boolean) Implements IPTZProvider.Tally

    End Sub

End Class
