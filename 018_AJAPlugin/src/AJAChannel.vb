' Wraps one input or output channel of an AJADevice for AVSDK, and translates between
' AVVideoFormat and the native NTV2VideoFormat through AJANative calls. The constructor seeds the
' channel's state: inputs take their format from the live signal, and outputs read the format
' already programmed for their index. Three fields move together: m_VideoFormat (what callers
' see), m_NativeVideoFormat (the native ID behind it) and m_DetectVideoFormat (the last signal
' format reported by HasFormatChanged). SetVideoFormat checks AJAStream for running streams, may
' replace the request with the detected signal, and writes the native format to one or more
' hardware indexes chosen by GetIndexes or GetFormatIndexes. CreateStream then hands the index and
' a start/end pair to a new AJAStream.
Imports AVSDK

''' <summary>
''' AJAChannel implements AVChannel for the AJA Device
''' </summary>
Public Class AJAChannel
	Inherits AVChannel
	''' <summary>
	''' index is the zero-based hardware channel number. The same value is passed to every AJANative
	''' call for this channel, appears one-based in Name, and selects the start/end pair in
	''' CreateStream.
	''' </summary>
	Public Sub New(device As AJADevice, index As Integer, type As AVChannelType)
		MyBase.New(device)
		ajaDevice = device
		m_Index = index
           m_Type = type

		' The connector must be set before _SignalDetect runs, because GetSignalFormat picks its
		' connector selector from m_VideoConnector. On boards that are not multi-HDMI it stays at
		' the field default None, which gives selector 0.
		If device.IsMultiHDMI Then
               m_VideoConnector = AVVideoConnector.HDMI
		End If

           ' Inputs report whatever signal is present now. Outputs have no signal to sense, so
           ' they report the format the hardware index is already set to.
           If type = AVChannelType.Input Then
			_SignalDetect()
		Else
               ' This reads the programmed format for this channel's index. If the device returns
               ' an ID with no match in ConvertVideoFormat, m_VideoFormat ends up with only its
               ' colour space set.
               m_NativeVideoFormat = AJANative.AJAGetVideoFormat(ajaDevice.m_Device, index)
			m_VideoFormat = ConvertVideoFormat(m_NativeVideoFormat)
		End If
           ' This is read once, here. GetAudioFormat reports this count and never queries the
           ' device again.
           m_AudioChannels = AJANative.AJAGetNumberAudioChannels(ajaDevice.m_Device)
	End Sub

       ''' <summary>
       ''' Maps the connector to the integer selector that AJAGetInputVideoFormat expects: HDMI 1,
       ''' RGB 2, YPrPb 3, YPrPb_SD 4, and anything else, including None and SDI, 0. For example, an
       ''' HDMI connector on the second input calls AJAGetInputVideoFormat(device, 1, 1,
       ''' progressive). The result can be NTV2_FORMAT_UNKNOWN, and every caller checks for that.
       ''' </summary>
       Protected Function GetSignalFormat(progressive As Boolean) As AJANative.NTV2VideoFormat
           Dim index As Integer = 0
           If m_VideoConnector = AVVideoConnector.HDMI Then
               index = 1
           ElseIf m_VideoConnector = AVVideoConnector.RGB Then
               index = 2
           ElseIf m_VideoConnector = AVVideoConnector.YPrPb Then
               index = 3
           ElseIf m_VideoConnector = AVVideoConnector.YPrPb_SD Then
               index = 4
           End If

           ' progressive is passed straight through. _SignalDetect and HasFormatChanged always
           ' pass False, while SetVideoFormat passes True only for progressive requests, so the
           ' two paths can read the same signal differently.
           Dim result = AJANative.AJAGetInputVideoFormat(ajaDevice.m_Device, m_Index, index, progressive)

           Return result
       End Function

	''' <summary>
	''' Sets the detection baseline and the reported format from the same reading. Because of this,
	''' the next HasFormatChanged call does not report the signal that was just adopted. With no
	''' signal, all three fields take the unknown value and its empty-size conversion.
	''' </summary>
	Private Sub _SignalDetect()
           m_DetectVideoFormat = GetSignalFormat(False)
           m_NativeVideoFormat = m_DetectVideoFormat
		m_VideoFormat = ConvertVideoFormat(m_NativeVideoFormat)
	End Sub

       ''' <summary>
       ''' Change Detection is supported
       ''' </summary>
       Public Overrides ReadOnly Property ChangeDetection() As Boolean
           Get
               Return True
           End Get
       End Property

       ''' <summary>
       ''' Detect a change in the signal
       ''' </summary>
       ''' <param name="newFormat">New Video Format detected</param>
       Public Overrides Function HasFormatChanged(ByRef newFormat As AVVideoFormat) As Boolean
           ' If the current format is 2160 lines tall and the device cannot detect 4K on this
           ' connector, the method returns False without polling. This keeps polling from ever
           ' reporting a change while such a format is in use.
           If m_VideoFormat.Dimensions.Height >= 2160 And Not ajaDevice.IsSignalDetect4K(m_VideoConnector) Then
               Return False
           End If
           ' Polls with the same progressive=False flag that _SignalDetect uses, so the values
           ' being compared come from the same kind of query.
           Dim newnat As AJANative.NTV2VideoFormat = GetSignalFormat(False)

           ' A lost signal (unknown) is never reported as a change, and the baseline is kept. If
           ' the same format later returns, no change is reported either.
           If newnat <> AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
               ' If the baseline is unknown, it falls back to the native format. For example, a
               ' channel built with no signal has an unknown baseline. If SetVideoFormat then sets
               ' 1080i_5000 and a 1080i_5000 signal appears, the baseline becomes 1080i_5000 and
               ' no change is reported.
               If m_DetectVideoFormat = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                   m_DetectVideoFormat = m_NativeVideoFormat
               End If

               ' newFormat is written only when the method returns True. Updating the baseline
               ' here means each change is reported once. m_VideoFormat and m_NativeVideoFormat
               ' are left as they are until SetVideoFormat or _SignalDetect runs.
               If newnat <> m_DetectVideoFormat Then
                   ' Changed!!
                   newFormat = ConvertVideoFormat(newnat)
                   m_DetectVideoFormat = newnat
                   Return True
               End If
           End If
           Return False
       End Function

       Public Overrides ReadOnly Property Name() As String
           Get
               If m_Type = AVChannelType.Input Then
                   ' The index is shown one-based. Input index 0 on a device named X reads "X
                   ' Input 1", and output index 3 reads "X Output 4".
                   Return m_Device.Name & " Input " & (m_Index + 1)
               Else
                   Return m_Device.Name & " Output " & (m_Index + 1)
               End If
           End Get
       End Property

	''' <summary>
	''' Create the stream associated with this channel
	''' </summary>
       Public Overrides Function CreateStream() As AVStream
           ' The start/end pair passed to AJAStream follows a fixed pattern for channel n (0–7):
           ' start is always 6n. For inputs, end is 6n+5; for outputs, end is 6n+3. For example,
           ' output index 2 gives 12..15 and input index 2 gives 12..17. Any index outside 0–7
           ' throws before a stream is created.
           Dim start As Integer = 0
           Dim [end] As Integer = 0

           If m_Type = AVChannelType.Input Then
               ' Monitor mode options for input stream
               Select Case m_Index
                   Case 0
                       start = 0 : [end] = 5
                   Case 1
                       start = 6 : [end] = 11
                   Case 2
                       start = 12 : [end] = 17
                   Case 3
                       start = 18 : [end] = 23
                   Case 4
                       start = 24 : [end] = 29
                   Case 5
                       start = 30 : [end] = 35
                   Case 6
                       start = 36 : [end] = 41
                   Case 7
                       start = 42 : [end] = 47
                   Case Else
                       Throw New AJAException("Invalid Stream Index")
               End Select
           Else
               ' Routing mode options for output stream
               Select Case m_Index
                   Case 0
                       start = 0 : [end] = 3
                   Case 1
                       start = 6 : [end] = 9
                   Case 2
                       start = 12 : [end] = 15
                   Case 3
                       start = 18 : [end] = 21
                   Case 4
                       start = 24 : [end] = 27
                   Case 5
                       start = 30 : [end] = 33
                   Case 6
                       start = 36 : [end] = 39
                   Case 7
                       start = 42 : [end] = 45
                   Case Else
                       Throw New AJAException("Invalid Stream Index")
               End Select

           End If
           ' The stream receives the channel itself along with the index, direction and range.
           ' Format state therefore stays on this object rather than being copied into the
           ' stream's arguments.
           Return New AJAStream(Me, m_Index, m_Type, start, [end])
       End Function

       Public Overrides Function GetAudioConnector() As AVAudioConnector
           Return m_AudioConnector
       End Function

       ''' <summary>
       ''' The audio format is fixed at 48 kHz, 32-bit non-float samples, whatever the audio
       ''' connector. Only the channel count comes from the device, and it was read in the
       ''' constructor.
       ''' </summary>
       Public Overrides Function GetAudioFormat() As AVSDK.AVAudioFormat
           Return New AVAudioFormat() With { _
                    .Channels = m_AudioChannels, _
                    .BitRate = 32, _
                    .Float = False, _
                    .SampleRate = 48000 _
            }
       End Function

	''' <summary>
	''' This list is the same for every device and every channel direction.
	''' </summary>
	Public Overrides Function GetSupportedAudioConnectors() As AVSDK.AVAudioConnector()
           Return New AVAudioConnector() { _
                  AVAudioConnector.Embedded, _
                  AVAudioConnector.AES, _
                  AVAudioConnector.Analog _
          }
	End Function

	Public Overrides Function GetSupportedVideoConnectors() As AVSDK.AVVideoConnector()
           ' This list is the same for every device and direction. It includes None, which is the
           ' connector's starting value on boards that are not multi-HDMI.
           Return New AVVideoConnector() {AVVideoConnector.None, AVVideoConnector.SDI, AVVideoConnector.HDMI, AVVideoConnector.RGB, AVVideoConnector.YPrPb, AVVideoConnector.YPrPb_SD}
	End Function

	Public Overrides Function GetVideoConnector() As AVSDK.AVVideoConnector
           Return m_VideoConnector
	End Function

       ''' <summary>
       ''' On inputs, redetects right away so the reported format follows the new connector. This
       ''' replaces any format set earlier through SetVideoFormat.
       ''' </summary>
       Public Overrides Sub SetVideoConnector(av As AVVideoConnector)
           ' The connector is stored before redetection because GetSignalFormat reads it. On
           ' outputs the connector is only stored, and the reported format does not change.
           m_VideoConnector = av
           If m_Type = AVChannelType.Input Then
               _SignalDetect()
           End If
       End Sub

       Public Overrides Sub SetAudioConnector(av As AVAudioConnector)
           ' The connector is only stored; no native call is made here. GetAudioConnector returns
           ' it, and GetAudioFormat does not depend on it.
           m_AudioConnector = av
       End Sub

       ''' <summary>
       ''' Convert from a AVVideoFormat to a native AJA format value
       ''' </summary>
       ''' <remarks>Conversion is not always exact, we try to find a match, otherwise the caller will decide what to do</remarks>
       Friend Function ConvertToNativeVideoFormat(fmt As AVVideoFormat) As AJANative.NTV2VideoFormat
           ' The lookup nests height, then frame rate, then field format. Each level needs an
           ' exact match, and the rates are compared against Single literals, so 59.9 finds
           ' nothing. Any path with no matching case drops out of the outer Select and returns
           ' NTV2_FORMAT_UNKNOWN. For heights other than 2160, width is ignored.
           Select Case fmt.Dimensions.Height
               Case 1080
                   Select Case fmt.FrameRate
                       Case 25
                           Select Case fmt.FieldFormat
                               Case AVSDK.AVFieldFormat.Interlaced
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5000
                               Case AVSDK.AVFieldFormat.Progressive
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2500
                               Case AVSDK.AVFieldFormat.SegmentedFrames
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2500_2
                           End Select
                       ' At 1080 lines, 50, 59.94 and 60 map to the "_A" progressive IDs whatever
                       ' the field format. This function therefore never produces the non-"_A"
                       ' IDs; SetVideoFormat only sees those when the detected signal overrides
                       ' the request.
                       Case 50
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000_A
                       Case 60
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000_A
                       Case 59.94F
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994_A
                       Case 30
                           Select Case fmt.FieldFormat
                               Case AVSDK.AVFieldFormat.Interlaced
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_6000
                               Case AVSDK.AVFieldFormat.Progressive
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_3000
                               Case AVSDK.AVFieldFormat.SegmentedFrames
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_3000_2
                           End Select
                       Case 29.97F
                           Select Case fmt.FieldFormat
                               Case AVSDK.AVFieldFormat.Interlaced
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5994
                               Case AVSDK.AVFieldFormat.Progressive
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2997
                               Case AVSDK.AVFieldFormat.SegmentedFrames
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2997_2
                           End Select
                       ' Both spellings of the 23.976 rate are accepted. ConvertVideoFormat
                       ' produces 23.98, so a converted format survives a round trip.
                       Case 23.98F, 23.976F
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2398
                       Case 24
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2400
                   End Select
               ' At 720 lines the field format is ignored. Rates 30, 29.97 and 24 have no case
               ' here and end as unknown.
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
               ' 576 and 480 share this branch, and the rate alone picks the line standard. 25
               ' gives a 625 ID and 29.97 gives a 525 ID, whatever the height. Progressive
               ' requests at 25 or 29.97 match no inner case, so 720x576 progressive 25 returns
               ' unknown.
               Case 576, 480
                   Select Case fmt.FrameRate
                       Case 25
                           Select Case fmt.FieldFormat
                               Case AVSDK.AVFieldFormat.Interlaced
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_625_5000
                               Case AVSDK.AVFieldFormat.SegmentedFrames
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_625psf_2500
                           End Select
                       Case 29.97F
                           Select Case fmt.FieldFormat
                               Case AVSDK.AVFieldFormat.Interlaced
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_5994
                               Case AVSDK.AVFieldFormat.SegmentedFrames
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525psf_2997
                           End Select
                       Case 23.98F, 23.976F
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2398
                       Case 24
                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2400
                   End Select
               Case 2160
                   ' The device capability decides the ID family. Single-frame-buffer devices get
                   ' the 4096x2160/3840x2160 IDs, and other devices get the four-quadrant
                   ' 4x2048/4x1920 IDs. Width 4096 picks the 4096 variant; any other width, such
                   ' as 3840, picks the 3840 variant.
                   If ajaDevice.IsSingleFrameBuffer4K Then
                       If fmt.Dimensions.Width = 4096 Then
                           Select Case fmt.FrameRate
                               Case 25
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2500
                                       ' At 2160 lines an interlaced request maps to the same
                                       ' progressive ID as a progressive one. ConvertVideoFormat
                                       ' then reports it as progressive.
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2500
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_2500
                                   End Select
                               Case 30
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_3000
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_3000
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_3000
                                   End Select
                               Case 29.97F
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2997
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2997
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_2997
                                   End Select
                               Case 23.98F, 23.976F
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2398
                               Case 24
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2400
                               Case 50
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_5000
                               Case 59.94F
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_5994
                               Case 60
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_6000
                           End Select
                       Else
                           Select Case fmt.FrameRate
                               Case 25
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2500
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2500
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_2500
                                   End Select
                               Case 30
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_3000
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_3000
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_3000
                                   End Select
                               Case 29.97F
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2997
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2997
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_2997
                                   End Select
                               Case 23.98F, 23.976F
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2398
                               Case 24
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2400
                               Case 50
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_5000
                               Case 59.94F
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_5994
                               Case 60
                                   Return AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_6000
                           End Select
                       End If
                   Else
                       ' The four-quadrant branch maps the same rate and field combinations as the
                       ' single-buffer branch above. The result is an ID made of four 1080-line
                       ' pieces, which GetIndexes and GetFormatIndexes later spread across several
                       ' hardware indexes.
                       If fmt.Dimensions.Width = 4096 Then
                           ' 4 x 2048x1080
                           Select Case fmt.FrameRate
                               Case 25
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2500
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2500
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_2500
                                   End Select
                               Case 30
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_3000
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_3000
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_3000
                                   End Select
                               Case 29.97F
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2997
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2997
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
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
                           ' 4 x 1920X1080
                           Select Case fmt.FrameRate
                               Case 25
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2500
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2500
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_2500
                                   End Select
                               Case 30
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_3000
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_3000
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_3000
                                   End Select
                               Case 29.97F
                                   Select Case fmt.FieldFormat
                                       Case AVSDK.AVFieldFormat.Progressive
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2997
                                       Case AVSDK.AVFieldFormat.Interlaced
                                           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2997
                                       Case AVSDK.AVFieldFormat.SegmentedFrames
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
                   End If
           End Select
           ' This is reached for any height not listed and for any unmatched rate or field within
           ' a listed height. Callers decide what to do: SetVideoFormat throws on unknown unless
           ' the detected signal replaced it first.
           Return AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN
       End Function

       ''' <summary>
       ''' Convert from a native AJA format value to an AVVideoFormat, the inverse of
       ''' ConvertToNativeVideoFormat. Frames are 8-bit YUV, 2 bytes a pixel; the rate counts frames,
       ''' so 1080i_5000 is interlaced 25. Formats with no AVVideoFormat give an empty size.
       ''' </summary>
       Friend Shared Function ConvertVideoFormat(fmt As AJANative.NTV2VideoFormat) As AVVideoFormat
           ' This is a many-to-one mapping. The "_A" and plain 1080p IDs, and the single-buffer
           ' and four-quadrant 4K IDs, each collapse to one AVVideoFormat. Converting back through
           ' ConvertToNativeVideoFormat then chooses by device capability and always yields "_A"
           ' for 1080p 50/59.94/60.
           Select Case fmt
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5000
                   Return MakeVideoFormat(1920, 1080, 25, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2500
                   Return MakeVideoFormat(1920, 1080, 25, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2500_2
                   Return MakeVideoFormat(1920, 1080, 25, AVFieldFormat.SegmentedFrames)
               ' Both native 1080p 50 IDs give the same AVVideoFormat. When SetVideoFormat swaps
               ' in a detected plain 1080p_5000, the fmt it stores looks the same as a Level A
               ' request.
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000_A, AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000
                   Return MakeVideoFormat(1920, 1080, 50, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994_A, AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994
                   Return MakeVideoFormat(1920, 1080, 59.94F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000_A, AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000
                   Return MakeVideoFormat(1920, 1080, 60, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_6000
                   Return MakeVideoFormat(1920, 1080, 30, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_3000
                   Return MakeVideoFormat(1920, 1080, 30, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_3000_2
                   Return MakeVideoFormat(1920, 1080, 30, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080i_5994
                   Return MakeVideoFormat(1920, 1080, 29.97F, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2997
                   Return MakeVideoFormat(1920, 1080, 29.97F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080psf_2997_2
                   Return MakeVideoFormat(1920, 1080, 29.97F, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2398
                   Return MakeVideoFormat(1920, 1080, 23.98F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_2400
                   Return MakeVideoFormat(1920, 1080, 24, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_2500
                   Return MakeVideoFormat(1280, 720, 25, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_5000
                   Return MakeVideoFormat(1280, 720, 50, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_5994
                   Return MakeVideoFormat(1280, 720, 59.94F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_6000
                   Return MakeVideoFormat(1280, 720, 60, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_720p_2398
                   Return MakeVideoFormat(1280, 720, 23.98F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_625_5000
                   Return MakeVideoFormat(720, 576, 25, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_625psf_2500
                   Return MakeVideoFormat(720, 576, 25, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_525_5994
                   Return MakeVideoFormat(720, 480, 29.97F, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_525psf_2997
                   Return MakeVideoFormat(720, 480, 29.97F, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2398
                   Return MakeVideoFormat(720, 480, 23.98F, AVFieldFormat.Interlaced)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_525_2400
                   Return MakeVideoFormat(720, 480, 24, AVFieldFormat.Interlaced)
               ' The 4096-wide single-buffer ID and its 4x2048 quadrant counterpart share one
               ' case. A format detected on either kind of device is reported the same way.
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2500, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2500
                   Return MakeVideoFormat(4096, 2160, 25, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_2500, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_2500
                   Return MakeVideoFormat(4096, 2160, 25, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_3000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_3000
                   Return MakeVideoFormat(4096, 2160, 30, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_3000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_3000
                   Return MakeVideoFormat(4096, 2160, 30, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2997, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2997
                   Return MakeVideoFormat(4096, 2160, 29.97F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160psf_2997, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080psf_2997
                   Return MakeVideoFormat(4096, 2160, 29.97F, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2398, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2398
                   Return MakeVideoFormat(4096, 2160, 23.98F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_2400, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_2400
                   Return MakeVideoFormat(4096, 2160, 24, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_5000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_5000
                   Return MakeVideoFormat(4096, 2160, 50, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_5994, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_5994
                   Return MakeVideoFormat(4096, 2160, 59.94F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_4096x2160p_6000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x2048x1080p_6000
                   Return MakeVideoFormat(4096, 2160, 60, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2500, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2500
                   Return MakeVideoFormat(3840, 2160, 25, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_2500, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_2500
                   Return MakeVideoFormat(3840, 2160, 25, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_3000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_3000
                   Return MakeVideoFormat(3840, 2160, 30, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_3000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_3000
                   Return MakeVideoFormat(3840, 2160, 30, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2997, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2997
                   Return MakeVideoFormat(3840, 2160, 29.97F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160psf_2997, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080psf_2997
                   Return MakeVideoFormat(3840, 2160, 29.97F, AVFieldFormat.SegmentedFrames)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2398, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2398
                   Return MakeVideoFormat(3840, 2160, 23.98F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_2400, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_2400
                   Return MakeVideoFormat(3840, 2160, 24, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_5000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_5000
                   Return MakeVideoFormat(3840, 2160, 50, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_5994, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_5994
                   Return MakeVideoFormat(3840, 2160, 59.94F, AVFieldFormat.Progressive)
               Case AJANative.NTV2VideoFormat.NTV2_FORMAT_3840x2160p_6000, AJANative.NTV2VideoFormat.NTV2_FORMAT_4x1920x1080p_6000
                   Return MakeVideoFormat(3840, 2160, 60, AVFieldFormat.Progressive)
           End Select
           ' Unknown or unmapped IDs return a format with zero dimensions and no rate. It still
           ' carries YUV, so it passes SetVideoFormat's colour-space check, but it converts back
           ' to NTV2_FORMAT_UNKNOWN.
           Return New AVVideoFormat With {.ColorSpace = AVColorSpace.YUV}
       End Function

       Private Shared Function MakeVideoFormat(width As Integer, height As Integer, rate As Single, field As AVFieldFormat) As AVVideoFormat
           ' Stride is two bytes per pixel per row: 1920 wide gives 3840, and 4096 wide gives
           ' 8192. Every format this class builds is marked YUV, the only colour space
           ' SetVideoFormat accepts.
           Return New AVVideoFormat With {.Dimensions = New Size(width, height), .FrameRate = rate, .FieldFormat = field, .ColorSpace = AVColorSpace.YUV, .Stride = width * 2}
       End Function

       Public Overrides Function GetVideoFormat() As AVVideoFormat
           ' Returns the stored format without polling. A signal change shows here only after
           ' SetVideoFormat or SetVideoConnector updates it, not after HasFormatChanged.
           Return m_VideoFormat
       End Function

       ''' <summary>
       ''' Gets the indexes for this channel mode of operation
       ''' </summary>
       ''' <param name="startIndex">Channel starting index</param>
       ''' <param name="fmt">Stream format</param>
       ''' <param name="c">Video Connector</param>
       ''' <remarks>Most modes only need one index. HDMI 4K requires two indexes when 4 x 1080 3G, and 4 indexes in 4k SDI Quadrant. UHD requires 2 indexes</remarks>
       Public Shared Function GetIndexes(dev As AJADevice, startIndex As Integer, fmt As AVSDK.AVVideoFormat, c As AVVideoConnector) As Integer()
           ' Only 2160-line formats can span more than one hardware index. Every other height, and
           ' single-frame-buffer native 4K, falls through to the single-index array at the end.
           If fmt.Dimensions.Height = 2160 Then
               ' When the device lacks native 4K, the frame is built from separate 1080-line
               ' channels. The connector then decides how many indexes are needed and which start
               ' positions are allowed.
               If Not AJANative.AJAGetNative4K(dev.m_Device) Then
                   ' UHD mode
                   If c = AVVideoConnector.HDMI Then
                       ' Boards with more than one HDMI input accept only starts 0 and 1. Start 0
                       ' gives {0,1} and start 1 gives {2,3}, so the second HDMI input maps to the
                       ' upper pair rather than to {1,2}.
                       If AJANative.AJAGetHDMIInputs(dev.m_Device) > 1 Then
                           If startIndex <> 0 And startIndex <> 1 Then
                               Throw New AJAException("4K HDMI is not supported on this channel")
                           Else
                               If startIndex = 1 Then
                                   Return New Integer() {2, 3}
                               Else
                                   Return New Integer() {startIndex, startIndex + 1}
                               End If
                           End If
                       Else
                           ' With a single HDMI input, starts 0 and 2 are allowed and each takes
                           ' itself and the next index: 0 gives {0,1} and 2 gives {2,3}.
                           If startIndex <> 0 And startIndex <> 2 Then
                               Throw New AJAException("4K HDMI is not supported on this channel")
                           Else
                               Return New Integer() {startIndex, startIndex + 1}
                           End If
                       End If
                   Else
                       ' Non-HDMI connectors (SDI and the others) use four consecutive indexes.
                       ' Start 0 gives {0,1,2,3}, start 4 gives {4,5,6,7}, and any other start
                       ' throws.
                       If startIndex <> 0 And startIndex <> 4 Then
                           Throw New AJAException("4K is not supported on this channel")
                       Else
                           Return New Integer() {startIndex, startIndex + 1, startIndex + 2, startIndex + 3}
                       End If
                   End If
               Else
                   ' native 4K
                   If Not dev.IsSingleFrameBuffer4K Then
                       ' Quad or 1 pass
                       If startIndex <> 0 And startIndex <> 4 And startIndex <> 2 And startIndex <> 6 Then
                           Throw New AJAException("4K is not supported on this channel")
                       Else
                           ' Native 4K without a single frame buffer uses an aligned pair. Starts
                           ' 0, 2, 4 and 6 give {n, n+1}, for example 6 gives {6,7}, and odd
                           ' starts throw.
                           Return New Integer() {startIndex, startIndex + 1}
                       End If
                   End If
               End If
           End If

           ' Normal operation
           Return New Integer() {startIndex}
       End Function

       ''' <summary>
       ''' Return the indexes that are associated with the format/connector
       ''' </summary>
       ''' <param name="startIndex">Channel Starting index</param>
       ''' <param name="fmt">Video Format</param>
       ''' <remarks>In most cases, there is only one index interacting at a time. However, there are some cases
       ''' where the indexes need to be coordinated so that framebuffers align.
       ''' </remarks>
       Public Shared Function GetFormatIndexes(startIndex As Integer, fmt As AVVideoFormat) As Integer()
           ' An extended format claims all eight indexes whatever startIndex is, so one channel's
           ' format change reaches every channel of the device. Otherwise only the channel's own
           ' index is returned. The comment lines after the Return are never executed.
           If AJAStream.FormatIsExtended(fmt) Then
               ' 3G/4K mode
               Return New Integer() {0, 1, 2, 3, 4, 5, 6, 7}
               ' For full frame rate 4096 Interlaced mode, the result does not display correctly. The other indexes should be disabled (All Disabled).
               ' For full frame rate 4096 Interlaced mode with “4 Modes” enabled , it should set the other indexes to “3G A”
               ' As odd channels switch between 3G B to 3G A. Setting them to 3G A will get the content set for 3G A. Since this is an 'unofficial' AJA configuration, it is unlikely
               ' this issue would be encountered.
           Else
               Return New Integer() {startIndex}
           End If
       End Function

	''' <summary>
	''' The steps run in this order: validate the colour space and check that the channels are free;
	''' convert the request; for inputs, possibly adopt the detected signal; pick the indexes to
	''' write; run the device-mode checks; normalise 1080p Level B; write index 0 and then each
	''' chosen index; and finally store the result. Any exception leaves the three format fields as
	''' they were.
	''' </summary>
	Public Overrides Sub SetVideoFormat(fmt As AVSDK.AVVideoFormat)
           Dim ajadev = DirectCast(m_Device, AJADevice)

		' Only YUV is accepted, matching the colour space that ConvertVideoFormat and
		' MakeVideoFormat always produce.
		If fmt.ColorSpace <> AVColorSpace.YUV Then
               Throw New AJAException("Video format not supported")
		End If

		' These indexes come from the requested format, before any signal override. Every index
		' the format would span must be free of a running stream. The same array is reused as the
		' write list on multi-HDMI and single-frame-buffer devices.
		Dim indexes As Integer() = GetIndexes(ajadev, m_Index, fmt, m_VideoConnector)
		For Each i As Integer In indexes
               If AJAStream.ChannelInUse(ajadev.Index, i) Then
				' Stream is active, this message is generated when setting the format while a stream is using the format
                   Throw New AJAException("Channel is currently in use")
			End If
		Next i

		' v may be NTV2_FORMAT_UNKNOWN at this point. It is rejected only in the Else branch
		' below, after the input override has had a chance to replace it.
		Dim v As AJANative.NTV2VideoFormat = ConvertToNativeVideoFormat(fmt)

           Dim idxs() As Integer
           If m_Type = AVChannelType.Input Then
               ' The progressive flag follows the requested field format, so a progressive request
               ' asks the hardware for a progressive reading of the signal. If nothing is
               ' detected, the request is written unchanged.
               Dim sigformat = GetSignalFormat(fmt.FieldFormat = AVSDK.AVFieldFormat.Progressive)
               If sigformat = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                   ' Signal cannot be detected yet, we will set to the requested format regardless
                   sigformat = v
               End If

               ' The detected signal wins whenever it differs from the request, except for a
               ' 2160-line request on a non-HDMI connector, which is kept. For example, asking for
               ' 1080p 25 on an SDI input that carries 1080i_5000 stores 1080i 25. Asking for
               ' 3840x2160 on SDI with a different signal keeps 3840x2160.
               If sigformat <> v AndAlso (Not (fmt.Dimensions.Height = 2160) Or m_VideoConnector = AVVideoConnector.HDMI) Then
                   v = sigformat
                   ' fmt is rebuilt from the detected ID, so m_VideoFormat describes what is
                   ' actually written rather than what was asked for.
                   fmt = ConvertVideoFormat(v)
               End If
           End If

           ' This default applies on devices with per-channel formats that are neither multi-HDMI
           ' nor single-frame-buffer 4K capable (it is replaced below), and on single-format
           ' devices with no stream running.
           idxs = New Integer() {m_Index}

           Dim multiFormat As Boolean = ajaDevice.MultiFormat
           ' A single-format device with any stream running cannot be reprogrammed. The request is
           ' accepted only if it equals index 0's current format. Nothing is written, but the
           ' fields at the end are still updated.
           If Not multiFormat And AJAStream.StreamInUse(ajadev.Index) Then
               ' This device only supports one video format for all channels
               Dim f = AJANative.AJAGetVideoFormat(ajadev.m_Device, 0)
               If v <> f Then
                   ' The message shows both native IDs by enum name, for example "Selected:
                   ' NTV2_FORMAT_1080i_5000 Current: NTV2_FORMAT_720p_5000".
                   Throw New AJAException("This device supports one Video Format at a time." & vbCrLf & "Selected: " & v.ToString() & " Current: " & f.ToString())
               End If
           Else
               If v = AJANative.NTV2VideoFormat.NTV2_FORMAT_UNKNOWN Then
                   ' An unknown format is refused before anything is written. Whatever the
                   ' hardware held stays, along with the channel's previous fields.
                   Throw New AJAException("Unknown Video Format")
               Else
                   If multiFormat Then
                       ' This device supports one Video Format for each channel
                       
                       If Not ajadev.IsMultiHDMI And Not ajadev.IsSingleFrameBuffer4K Then
                           ' On these devices an extended (3G/4K) format is written to all eight
                           ' indexes, so it is checked against every running stream. A normal
                           ' format only touches this channel, but it is refused while any
                           ' extended stream runs.
                           idxs = GetFormatIndexes(m_Index, fmt)
                           Dim ext As Boolean = AJAStream.FormatIsExtended(fmt)
                           If ext Then
                               ' This passes only if no running stream uses a different format.
                               ' Two channels can therefore switch into the same extended format,
                               ' but one cannot diverge from the other.
                               If AJAStream.DifferentFormatInUse(ajadev.Index, fmt) Then
                                   ' Check to see if any streams are running and prevent changing formats
                                   Throw New AJAException("All Inputs must be set to the same Video Format in 3G/4K mode")
                               End If
                           Else
                               ' Check to see if any streams are running in 3G and prevent changing formats
                               If AJAStream.ExtendedInUse(ajadev.Index) Then
                                   Throw New AJAException("All Inputs must be set to the same Video Format in 3G/4K mode")
                               End If

                               ' Only index 0 runs the clock-family check.
                               ' CheckDifferentClockFamilyInUse is called with fixed flags True
                               ' and False, and its result is not read, so it can stop the change
                               ' only by throwing.
                               If m_Index = 0 Then
                                   AJAStream.CheckDifferentClockFamilyInUse(ajadev.Index, fmt, True, False)
                               End If
                           End If
                       Else
                           ' Multi-HDMI and single-frame-buffer 4K devices write exactly the span
                           ' from GetIndexes, for example {2,3} for a UHD request on the second
                           ' HDMI input of a multi-HDMI board.
                           idxs = indexes
                       End If
                   End If

                   ' Plain 1080p 50/59.94/60 can only get here through the signal override, since
                   ' ConvertToNativeVideoFormat returns the "_A" IDs. These formats are written as
                   ' Level A with per-channel conversion enabled. Every other format turns the
                   ' conversion off, so switching this channel away from Level B clears it.
                   Select Case v
                       Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000
                           '// Treat as Level-A
                           v = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5000_A
                           ' Since we know we detected a Level B setting, adjust the level setting so the framebuffer is widened
                           AJANative.AJASetSDIInLevelBtoLevelAConversion(ajaDevice.m_Device, m_Index, True)
                       Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994
                           '// Treat as Level-A
                           v = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_5994_A
                           AJANative.AJASetSDIInLevelBtoLevelAConversion(ajaDevice.m_Device, m_Index, True)
                       Case AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000
                           '// Treat as Level-A
                           v = AJANative.NTV2VideoFormat.NTV2_FORMAT_1080p_6000_A
                           AJANative.AJASetSDIInLevelBtoLevelAConversion(ajaDevice.m_Device, m_Index, True)
                       Case Else
                           AJANative.AJASetSDIInLevelBtoLevelAConversion(ajaDevice.m_Device, m_Index, False)
                   End Select

                   ' Index 0 is written first whenever no stream holds it, even if it is not in
                   ' idxs. The single-format check above reads index 0 as the device's format, so
                   ' this keeps that reading current. This call's result is not checked, unlike
                   ' the loop.
                   If Not AJAStream.ChannelInUse(ajadev.Index, 0) Then
                       AJANative.AJASetVideoFormat(ajaDevice.m_Device, v, 0)
                   End If

                   For Each i As Integer In idxs
                       ' A failed write throws at once. Indexes written before it keep the new
                       ' format, while the channel's stored format fields keep their old values.
                       If Not AJANative.AJASetVideoFormat(ajaDevice.m_Device, v, i) Then
                           Throw New AJAException("Could not set Video Format to " & v.ToString())
                       End If
                   Next


               End If
           End If


           ' The stored format is updated only after every check and write has succeeded.
           ' m_DetectVideoFormat is not touched, so HasFormatChanged keeps comparing the signal
           ' against its last reported detection, not against this value.
           m_NativeVideoFormat = v
		m_VideoFormat = fmt
           
	End Sub

       Public Overrides ReadOnly Property SignalDetect() As Boolean
           Get
               ' Returns True for every channel, input or output.
               Return True
           End Get
       End Property
       ''' <summary>
       ''' Zero-based hardware channel number. It is fixed at construction and is the first hardware
       ''' index this channel writes.
       ''' </summary>
       Private m_Index As Integer
       Private m_Type As AVChannelType
       ''' <summary>
       ''' What GetVideoFormat returns. It is set by the constructor, _SignalDetect and
       ''' SetVideoFormat, and never by HasFormatChanged.
       ''' </summary>
       Private m_VideoFormat As AVVideoFormat

       ''' <summary>
       ''' The native formatid for the AJA device
       ''' </summary>
       Private m_NativeVideoFormat As AJANative.NTV2VideoFormat

       ''' <summary>
       ''' Signal detected format
       ''' </summary>
       Private m_DetectVideoFormat As AJANative.NTV2VideoFormat
       ''' <summary>
       ''' Typed reference to the device passed to the constructor. It gives access to the native
       ''' handle m_Device and the capability flags without a cast.
       ''' </summary>
       Private ajaDevice As AJADevice
       ''' <summary>
       ''' Set once in the constructor from the device and reported by GetAudioFormat.
       ''' </summary>
       Private m_AudioChannels As Integer
       ''' <summary>
       ''' Starts as None, which makes GetSignalFormat use selector 0, unless the constructor
       ''' switches a multi-HDMI board to HDMI.
       ''' </summary>
       Private m_VideoConnector As AVSDK.AVVideoConnector = AVVideoConnector.None
       ''' <summary>
       ''' Starts as Embedded. It changes only through SetAudioConnector and is never sent to the
       ''' device by this class.
       ''' </summary>
       Private m_AudioConnector As AVAudioConnector = AVAudioConnector.Embedded
   End Class
