' Models one input or output channel of a device and keeps its video format twice: as the native
' hardware value and as an SDK format. Inputs learn their format by probing the signal on the
' selected connector. They do this when constructed, when the connector changes and each time
' HasFormatChanged is polled. Outputs read the format already programmed on the hardware.
' SetVideoFormat checks a requested format against channel use, the live signal and whether the
' device handles one format or several, then programs one or more frame stores and records the
' result. CreateStream gives an AJAStream the frame-store range reserved for this channel's index.
Partial Public Class AJAChannel
    Inherits AVSDK.AVChannel

    ''' <summary>
    ''' Zero-based channel number on the device; it picks the native channel to probe and the
    ''' frame-store range in CreateStream.
    ''' </summary>
    Private m_Index As Integer
    Private m_Type As AVSDK.AVChannelType
    Private m_VideoFormat As AVSDK.AVVideoFormat
    ''' <summary>
    ''' Native format last detected or applied; it is kept in step with m_VideoFormat, and
    ''' SetVideoFormat updates both only after every check and hardware write has passed.
    ''' </summary>
    Private m_NativeVideoFormat As AJANative.NTV2VideoFormat
    ''' <summary>
    ''' Last signal format seen by detection, the baseline HasFormatChanged compares against;
    ''' UNKNOWN means no usable baseline yet.
    ''' </summary>
    Private m_DetectVideoFormat As AJANative.NTV2VideoFormat

    Private m_AjaDevice As AJADevice
    ''' <summary>
    ''' Read once in the constructor and reported unchanged by GetAudioFormat.
    ''' </summary>
    Private m_AudioChannels As Integer
    ''' <summary>
    ''' Starts as SDI, which GetSignalFormat sends to the native probe as connector 0.
    ''' </summary>
    Private m_VideoConnector As AVSDK.AVVideoConnector = AVSDK.AVVideoConnector.SDI
    Sub New(ByVal device As AJADevice, ByVal index As Integer, ByVal type As AVSDK.AVChannelType)
        MyBase.New(device)

        m_AjaDevice = device
        m_Index = index
        m_Type = type

        ' Inputs take their format from the live signal, which can be UNKNOWN if nothing is
        ' connected.
        If type = AVSDK.AVChannelType.Input Then
            _SignalDetect()
        Else
            ' Outputs take whatever format the hardware already has for this channel index.
            m_NativeVideoFormat = AJANative.AJAGetVideoFormat(m_AjaDevice.m_Device, index)
            m_VideoFormat = ConvertVideoFormat(m_NativeVideoFormat)
        End If

        m_AudioChannels = AJANative.AJAGetNumberAudioChannels(m_AjaDevice.m_Device)
    End Sub
    ''' <summary>
    ''' Maps the SDK connector to the native connector number and asks the hardware which format it
    ''' sees on this channel. The progressive flag is passed straight through to the native probe.
    ''' </summary>
    Protected Function GetSignalFormat(ByVal progressive As Boolean) As AJANative.NTV2VideoFormat
        ' SDI, and any connector not listed below, stays 0.
        Dim connector As Integer = 0

        Select Case m_VideoConnector
            Case AVSDK.AVVideoConnector.Composite
                connector = 1
            Case AVSDK.AVVideoConnector.Component
                connector = 2
            Case AVSDK.AVVideoConnector.HDMI
                connector = 3
            Case AVSDK.AVVideoConnector.DisplayPort
                connector = 4
        End Select

        Dim fmt As AJANative.NTV2VideoFormat = AJANative.AJAGetInputVideoFormat(m_AjaDevice.m_Device, m_Index, connector, progressive)

        Return fmt

    End Function
    ''' <summary>
    ''' Always probes with progressive False and overwrites the detection baseline and both current
    ''' formats, so a missing signal leaves all three UNKNOWN.
    ''' </summary>
    Private Sub _SignalDetect()
        m_DetectVideoFormat = GetSignalFormat(False)
        m_NativeVideoFormat = m_DetectVideoFormat
        m_VideoFormat = ConvertVideoFormat(m_NativeVideoFormat)
    End Sub
    Public Overrides ReadOnly Property ChangeDetection() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Polled check for a signal change. It returns True and fills newFormat only when a known
    ''' signal differs from the baseline. Otherwise newFormat is left untouched.
    ''' </summary>
    Public Overrides Function HasFormatChanged(ByRef newFormat As AVSDK.AVVideoFormat) As Boolean

        ' Detection is skipped entirely while the channel holds a 2160-line format, so this always
        ' reports no change there.
        If m_VideoFormat.Dimensions.Height >= 2160 Then
            Return False
        End If

        Dim fmt As AJANative.NTV2VideoFormat = GetSignalFormat(False)

        ' An UNKNOWN reading, such as a lost signal, never counts as a change and leaves the
        ' baseline as it was.
        If fmt <> AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
            ' With no baseline yet, the configured format becomes the baseline, so a signal that
            ' matches what was set is not reported as new.
            If m_DetectVideoFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                m_DetectVideoFormat = m_NativeVideoFormat
            End If
            ' The baseline moves to the new reading, so the same change is reported only once.
            If fmt <> m_DetectVideoFormat Then
                newFormat = ConvertVideoFormat(fmt)
                m_DetectVideoFormat = fmt
                Return True
            End If
        End If


        Return False
    End Function
    Public Overrides ReadOnly Property Name() As String
        Get
            If m_Type = AVSDK.AVChannelType.Input Then
                ' Channel numbers are shown one-based: index 0 on a device named D is "D Input 1".
                Return m_Device.Name + " Input " + (m_Index + 1).ToString
            Else
                Return m_Device.Name + " Output " + (m_Index + 1).ToString
            End If
        End Get
    End Property

    Public Overrides Function CreateStream() As AVSDK.AVStream
        Dim fsStart As Integer = 0
        Dim fsEnd As Integer = 0

        ' Input stores start at index*6 and span six, so index 2 gets 12 to 17. Output stores
        ' start at the same index*6 but span only four, so output index 2 gets 12 to 15. Indexes
        ' outside 0 to 7 throw.
        If m_Type = AVSDK.AVChannelType.Input Then
            'can put 4 streams on a frame store (low resolution formats)
            'High resolution frame store is shared so we use the Inputs
            Select Case m_Index
                Case 0
                    fsStart = 0
                    fsEnd = 5
                Case 1
                    fsStart = 6
                    fsEnd = 11
                Case 2
                    fsStart = 12
                    fsEnd = 17
                Case 3
                    fsStart = 18
                    fsEnd = 23
                Case 4
                    fsStart = 24
                    fsEnd = 29
                Case 5
                    fsStart = 30
                    fsEnd = 35
                Case 6
                    fsStart = 36
                    fsEnd = 41
                Case 7
                    fsStart = 42
                    fsEnd = 47
                Case Else
                    Throw New AJAException("Invalid Stream Index")
            End Select
        Else
            'can put 2 streams on a frame store (low resolution and 2K)
            'High resolution frame store is shared so we use the Inputs
            Select Case m_Index
                Case 0
                    fsStart = 0
                    fsEnd = 3
                Case 1
                    fsStart = 6
                    fsEnd = 9
                Case 2
                    fsStart = 12
                    fsEnd = 15
                Case 3
                    fsStart = 18
                    fsEnd = 21
                Case 4
                    fsStart = 24
                    fsEnd = 27
                Case 5
                    fsStart = 30
                    fsEnd = 33
                Case 6
                    fsStart = 36
                    fsEnd = 39
                Case 7
                    fsStart = 42
                    fsEnd = 45
                Case Else
                    Throw New AJAException("Invalid Stream Index")
            End Select
        End If

        ' The stream receives this channel, its index and type, plus the inclusive frame-store
        ' range chosen above.
        Return New AJAStream(Me, m_Index, m_Type, fsStart, fsEnd)
    End Function

    Public Overrides Function GetAudioConnector() As AVSDK.AVAudioConnector
        ' Always reports SDI, whatever connector was requested.
        Return AVSDK.AVAudioConnector.Sdi
    End Function

    ''' <summary>
    ''' Fixed audio description: 48 kHz, 32-bit integer samples. Only the channel count comes from
    ''' the hardware.
    ''' </summary>
    Public Overrides Function GetAudioFormat() As AVSDK.AVAudioFormat
        Dim fmt As New AVSDK.AVAudioFormat()

        fmt.Channels = m_AudioChannels
        fmt.BitRate = 32
        fmt.Float = False
        fmt.SampleRate = 48000

        Return fmt
    End Function
    ''' <summary>
    ''' Fixed list of three connectors that does not query the hardware.
    ''' </summary>
    Public Overrides Function GetSupportedAudioConnectors() As AVSDK.AVAudioConnector()

        Dim conn(2) As AVSDK.AVAudioConnector

        conn(0) = AVSDK.AVAudioConnector.Sdi
        conn(1) = AVSDK.AVAudioConnector.Aes
        conn(2) = AVSDK.AVAudioConnector.Analog

        Return conn
    End Function
    ''' <summary>
    ''' Fixed list of five video connectors, matching the cases GetSignalFormat maps to native
    ''' numbers 0 to 4.
    ''' </summary>
    Public Overrides Function GetSupportedVideoConnectors() As AVSDK.AVVideoConnector()

        Dim conn(4) As AVSDK.AVVideoConnector

        conn(0) = AVSDK.AVVideoConnector.SDI
        conn(1) = AVSDK.AVVideoConnector.Composite
        conn(2) = AVSDK.AVVideoConnector.Component
        conn(3) = AVSDK.AVVideoConnector.HDMI
        conn(4) = AVSDK.AVVideoConnector.DisplayPort

        Return conn
    End Function
    Public Overrides Function GetVideoConnector() As AVSDK.AVVideoConnector
        Return m_VideoConnector
    End Function
    ''' <summary>
    ''' On inputs, detection reruns immediately, so GetVideoFormat reflects the signal on the new connector.
    ''' </summary>
    Public Overrides Sub SetVideoConnector(ByVal av As AVSDK.AVVideoConnector)
        ' The connector is stored for outputs as well, but only inputs re-probe.
        m_VideoConnector = av
        If m_Type = AVSDK.AVChannelType.Input Then
            _SignalDetect()
        End If
    End Sub
    ''' <summary>
    ''' Turns an SDK format into a native format by switching on height, then frame rate, then field
    ''' format. Any combination without a case falls through to UNKNOWN. For example, 1080 lines at
    ''' 25 fps PSF gives 1080psf_2500_2, while 576 lines at 25 fps progressive has no case and
    ''' returns UNKNOWN.
    ''' </summary>
    Friend Shared Function ConvertToNativeVideoFormat(ByVal fmt As AVSDK.AVVideoFormat) As AJANative.NTV2VideoFormat
        Select Case fmt.Dimensions.Height
            Case 1080
                ' At 1080 lines, rates of 50, 59.94, 60, 23.98 and 24 ignore the field format;
                ' only 25, 30 and 29.97 split by interlace, progressive or PSF.
                Select Case fmt.FrameRate
                    Case 25
                        Select Case fmt.FieldFormat
                            Case AVSDK.AVFieldFormat.Interlace
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5000
                            Case AVSDK.AVFieldFormat.Progressive
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2500
                            Case AVSDK.AVFieldFormat.PSF
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2500_2
                        End Select
                    Case 50
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000_A
                    Case 60
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000_A
                    ' Fractional rates match only when FrameRate equals these single-precision
                    ' literals exactly.
                    Case 59.94F
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994_A
                    Case 30
                        Select Case fmt.FieldFormat
                            Case AVSDK.AVFieldFormat.Interlace
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_6000
                            Case AVSDK.AVFieldFormat.Progressive
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_3000
                            Case AVSDK.AVFieldFormat.PSF
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_3000_2
                        End Select
                    Case 29.97F
                        Select Case fmt.FieldFormat
                            Case AVSDK.AVFieldFormat.Interlace
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5994
                            Case AVSDK.AVFieldFormat.Progressive
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2997
                            Case AVSDK.AVFieldFormat.PSF
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2997_2
                        End Select
                    Case 23.98F, 23.976F
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2398
                    Case 24
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2400
                End Select
            Case 720
                Select Case fmt.FrameRate
                    Case 25
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_2500
                    Case 50
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_5000
                    Case 60
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_6000
                    Case 59.94F
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_5994
                    Case 23.98F, 23.976F
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_2398
                End Select
            ' 576 and 480 share one branch, so the frame rate alone decides between the 625 and
            ' 525 families.
            Case 576, 480
                Select Case fmt.FrameRate
                    Case 25
                        Select Case fmt.FieldFormat
                            Case AVSDK.AVFieldFormat.Interlace
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_625_5000
                            Case AVSDK.AVFieldFormat.PSF
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_625psf_2500
                        End Select
                    Case 29.97F
                        Select Case fmt.FieldFormat
                            Case AVSDK.AVFieldFormat.Interlace
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_5994
                            Case AVSDK.AVFieldFormat.PSF
                                Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525psf_2997
                        End Select
                    Case 23.98F, 23.976F
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2398
                    Case 24
                        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2400
                End Select
            Case 2160   '4k
                ' A 4096-wide frame selects the 2048-based quad formats; any other width at 2160
                ' lines selects the 1920-based ones.
                If fmt.Dimensions.Width = 4096 Then

                    Select Case fmt.FrameRate
                        Case 25
                            Select Case fmt.FieldFormat
                                ' Interlace has no 4K format of its own and is mapped to the
                                ' progressive one.
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2500
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_2500
                            End Select
                        Case 30
                            Select Case fmt.FieldFormat
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_3000
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_3000
                            End Select
                        Case 29.97F
                            Select Case fmt.FieldFormat
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2997
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_2997
                            End Select
                        Case 23.98F, 23.976F
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2398
                        Case 24
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2400
                        Case 50
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_5000
                        Case 59.94F
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_5994
                        Case 60
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_6000
                    End Select

                Else
                    Select Case fmt.FrameRate
                        Case 25
                            Select Case fmt.FieldFormat
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2500
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_2500
                            End Select
                        Case 30
                            Select Case fmt.FieldFormat
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_3000
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_3000
                            End Select
                        Case 29.97F
                            Select Case fmt.FieldFormat
                                Case AVSDK.AVFieldFormat.Progressive, AVSDK.AVFieldFormat.Interlace
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2997
                                Case AVSDK.AVFieldFormat.PSF
                                    Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_2997
                            End Select
                        Case 23.98F, 23.976F
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2398
                        Case 24
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2400
                        Case 50
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_5000
                        Case 59.94F
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_5994
                        Case 60
                            Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_6000
                    End Select
                End If
        End Select

        Return AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN
    End Function
    Public Overrides Function GetVideoFormat() As AVSDK.AVVideoFormat

        Return m_VideoFormat
    End Function
    ''' <summary>
    ''' Lists the channel indexes a format occupies starting at startIndex. A 2160-line format takes
    ''' four consecutive channels, so start 4 gives 4, 5, 6, 7, and any start other than 0 or 4
    ''' throws. Every other format takes just startIndex.
    ''' </summary>
    Public Shared Function GetIndexes(ByVal startIndex As Integer, ByVal fmt As AVSDK.AVVideoFormat) As Integer()
        'We have 8 channels. In 4k mode they all become
        'a single stream
        If fmt.Dimensions.Height = 2160 Then
            'Can only be 0 or 4
            If startIndex <> 0 And startIndex <> 4 Then
                Throw New AJAException("4K is not supported on this channel")
            End If
            Dim stream(3) As Integer

            stream(0) = startIndex
            stream(1) = startIndex + 1
            stream(2) = startIndex + 2
            stream(3) = startIndex + 3

            Return stream
        Else
            Dim c(0) As Integer
            c(0) = startIndex
            Return c
        End If
    End Function
    Public Shared Function GetFormatIndexes(ByVal startIndex As Integer, ByVal fmt As AVSDK.AVVideoFormat) As Integer()
        ' Extended formats claim all eight channel indexes, 0 to 7, whatever startIndex is.
        If AJAStream.FormatIsExtended(fmt) Then
            Dim all(7) As Integer
            all(0) = 0
            all(1) = 1
            all(2) = 2
            all(3) = 3
            all(4) = 4
            all(5) = 5
            all(6) = 6
            all(7) = 7
            Return all
        End If
        Dim c(0) As Integer
        c(0) = startIndex
        Return c
    End Function
    ''' <summary>
    ''' Applies a format to this channel. Checks run in this order: colour space, channel in use,
    ''' conversion to native, matching against the live input signal, device format rules, then the
    ''' hardware writes. Any failure throws before the stored formats change, so the channel keeps
    ''' its previous format.
    ''' </summary>
    Public Overrides Sub SetVideoFormat(ByVal fmt As AVSDK.AVVideoFormat)
        Dim device As AJADevice = CType(Me.m_Device, AJADevice)
        ' Only formats whose colour space is left Unknown are accepted.
        If fmt.ColorSpace <> AVSDK.AVColorSpace.Unknown Then
            Throw New AJAException("Video format not supported")
        End If

        If AJAStream.ChannelInUse(device.Index, Me.m_Index) Then
            Throw New AJAException("Channel is currently in use")
        End If

        Dim nativeFormat As AJANative.NTV2VideoFormat = ConvertToNativeVideoFormat(fmt)
        Dim sigFormat As AJANative.NTV2VideoFormat

        If Me.m_Type = AVSDK.AVChannelType.Input Then
            ' The probe uses the requested field format, unlike _SignalDetect, which always probes
            ' interlaced.
            sigFormat = GetSignalFormat(fmt.FieldFormat = AVSDK.AVFieldFormat.Progressive)

            ' With no signal present, the requested format is taken as it is.
            If sigFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                sigFormat = nativeFormat
            End If

            If sigFormat <> nativeFormat Then
                ' Below 2160 lines a mismatching live signal wins, and fmt is rebuilt from it. So
                ' a 1080i request on a 720p input ends up stored as 720p. 2160-line requests keep
                ' what was asked for.
                If fmt.Dimensions.Height <> 2160 Then
                    'Not multiformat - normalize this
                    nativeFormat = sigFormat
                    fmt = ConvertVideoFormat(nativeFormat)
                End If
            End If
        End If

        'for 4K 
        Dim index() As Integer = New Integer() {Me.m_Index}

        ' Single-format device with a stream already running: the new format must equal what frame
        ' store 0 already holds. Nothing is written to the hardware on this path; a match only
        ' updates the stored formats.
        If m_AjaDevice.MultiFormat = False And AJAStream.StreamInUse(device.Index) = True Then
            Dim currentVideoFormat As AJANative.NTV2VideoFormat = AJANative.AJAGetVideoFormat(device.m_Device, 0)
            If nativeFormat <> currentVideoFormat Then
                Throw New AJAException("This device supports one Video Format at a time." + vbCrLf + _
                                       "Selected: " + nativeFormat.ToString + " Current: " + currentVideoFormat.ToString)
            End If
        Else
            ' On the programming path an unconvertible request, UNKNOWN, is rejected here.
            If nativeFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                Throw New AJAException("Unknown Video Format")
            End If
            If m_AjaDevice.MultiFormat = True Then
                'look for channel indexes
                index = GetFormatIndexes(Me.m_Index, fmt)
                Dim extended As Boolean = AJAStream.FormatIsExtended(fmt)


                If extended Then
                    'if the device is in extended formate (SQD or 4K) then we can not have more than one input format.
                    'and we must only have 1 input.
                    'At this point we do not yet know if this is an input or output but we will assume input as we have more to loose.
                    'we should only throw an error for report

                    If AJAStream.DifferentFormatInUse(device.Index, fmt) Then
                        Throw New AJAException("All Inputs must be set to the same Video Format in 3G/4K mode")
                    End If
                Else
                    'Quad mode can have 4 different inputs formats but if something is already using the extended format
                    'then return error
                    If AJAStream.ExtendedInUse(device.Index) Then
                        Throw New AJAException("All Inputs must be set to the same Video Format in 3G/4K mode")
                    End If
                End If
            End If

            'Special check for AJAGetVideoFormat() on the H5 which always returns
            'a 3G format. 
            'So if it sees a regular 1080p format it -thinks- we want a 3G format
            'so it returns the vanilla 1080p format. 
            'So to handle this we translate regular 1080p formats to the equvalent A format.
            Select Case nativeFormat
                Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000
                    nativeFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000_A
                    AJANative.AJASetSDIInLevelBtoLevelAConversion(m_AjaDevice.m_Device, Me.m_Index, True)
                Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994
                    nativeFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994_A
                    AJANative.AJASetSDIInLevelBtoLevelAConversion(m_AjaDevice.m_Device, Me.m_Index, True)
                Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000
                    nativeFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000_A
                    AJANative.AJASetSDIInLevelBtoLevelAConversion(m_AjaDevice.m_Device, Me.m_Index, True)
                ' Every other format explicitly turns the level conversion off, so a setting left
                ' by an earlier 1080p request does not persist.
                Case Else
                    AJANative.AJASetSDIInLevelBtoLevelAConversion(m_AjaDevice.m_Device, Me.m_Index, False)
            End Select
            'set the frame stores
            For Each idx As Integer In index
                If AJANative.AJASetVideoFormat(m_AjaDevice.m_Device, nativeFormat, idx) = False Then
                    Throw New AJAException("Could not set Video Format to " + nativeFormat.ToString)
                End If
            Next
        End If

        ' Reached only after the checks, and any hardware writes, have all succeeded.
        m_NativeVideoFormat = nativeFormat
        m_VideoFormat = fmt
    End Sub
    Public Overrides ReadOnly Property SignalDetect() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
