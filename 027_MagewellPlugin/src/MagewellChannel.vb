' Connects the generic channel calls to one capture channel. The device channel is opened on first
' use and kept for later calls. Connector choices are translated to and from the library's
' input-type codes, which keep the connector kind above the low eight bits, so every mapping
' shifts by 8. The channel also reports its audio format and supported connectors, and creates
' streams with the stored video format.
Partial Public Class MagewellChannel
	Inherits AVSDK.AVChannel
	''' <summary>
	''' Opened on the first GetChannel call and then shared by every later call, including the
	''' handle each stream takes.
	''' </summary>
	Private m_Channel As MWChannel
	''' <summary>
	''' Set by SetVideoFormat and HasFormatChanged. Empty dimensions mean no format has been set,
	''' which CreateStream checks for.
	''' </summary>
	Private m_Format As AVSDK.AVVideoFormat
	''' <summary>
	''' Stays 48000 until SetVideoFormat reads a successful LPCM status with a positive rate.
	''' </summary>
	Private m_SampleRate As Integer = 48000

	''' <summary>
	''' If opening fails, the MWChannel constructor throws and m_Channel stays Nothing, so the next
	''' call tries again.
	''' </summary>
	Friend Function GetChannel() As MWChannel
		If m_Channel Is Nothing Then
			m_Channel = New MWChannel(GetInfo)
		End If
		Return m_Channel
	End Function

	Public Overrides Function CreateStream() As AVSDK.AVStream
		' With no format set, the live signal format is used; if no signal is locked, the unset
		' m_Format comes back unchanged.
		If m_Format.Dimensions = Drawing.Size.Empty Then
			m_Format = GetVideoFormat()
		End If
		Return New MagewellStream(Me, m_Format)
	End Function

	Public Overrides Sub SetVideoConnector(av As AVSDK.AVVideoConnector)
		Dim mwav As LibMWCapture.MWCAP_VIDEO_INPUT_TYPE = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_NONE
		' Connectors not listed here leave NONE, and the method returns without touching the
		' hardware.
		Select Case av
			Case AVSDK.AVVideoConnector.Component
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_COMPONENT
			Case AVSDK.AVVideoConnector.Composite
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_CVBS
			Case AVSDK.AVVideoConnector.HDMI
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_HDMI
			Case AVSDK.AVVideoConnector.SDI
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_SDI
			Case AVSDK.AVVideoConnector.VGA
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_VGA
			Case AVSDK.AVVideoConnector.Svideo
				mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_YC
		End Select
		If mwav = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_NONE Then
			Exit Sub
		End If
		' Puts the kind above the low eight bits, which matches the >> 8 decoding in
		' GetVideoConnector and GetSupportedVideoConnectors.
		mwav = mwav << 8
		Dim lv As Integer = LibMWCapture.MWSetVideoInputSource(GetChannel.Channel, mwav)
	End Sub

	Public Overrides Sub SetAudioConnector(av As AVSDK.AVAudioConnector)
		Dim mwav As LibMWCapture.MWCAP_AUDIO_INPUT_TYPE = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_NONE
		Select Case av
			Case AVSDK.AVAudioConnector.Line
				mwav = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_LINE_IN
			Case AVSDK.AVAudioConnector.Microphone
				mwav = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_MIC_IN
			' Embedded and any other value follow the current video connector: HDMI or SDI selects
			' that embedded audio, and anything else leaves NONE, so nothing changes.
			Case Else
				Select Case GetVideoConnector()
					Case AVSDK.AVVideoConnector.HDMI
						mwav = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_HDMI
					Case AVSDK.AVVideoConnector.SDI
						mwav = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_SDI
				End Select
		End Select
		If mwav = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_NONE Then
			Exit Sub
		End If
		mwav = mwav << 8
		Dim lv As Integer = LibMWCapture.MWSetAudioInputSource(GetChannel.Channel, mwav)
	End Sub

	Public Overrides Function GetAudioConnector() As AVSDK.AVAudioConnector
		Dim lv As Integer
		Dim mwav As LibMWCapture.MWCAP_AUDIO_INPUT_TYPE = LibMWCapture.MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_NONE
		lv = LibMWCapture.MWGetAudioInputSource(GetChannel.Channel, mwav)
		If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
			' After the shift, 4 is Line and 8 is Microphone. Every other kind is reported as
			' Embedded, and Undefined is returned only when the call fails.
			Select Case mwav >> 8
				Case 4
					Return AVSDK.AVAudioConnector.Line
				Case 8
					Return AVSDK.AVAudioConnector.Microphone
				Case Else
					Return AVSDK.AVAudioConnector.Embedded
			End Select
		End If

		Return AVSDK.AVAudioConnector.Undefined
	End Function

	Public Overrides Function GetVideoConnector() As AVSDK.AVVideoConnector
		Dim lv As Integer
		Dim mwav As LibMWCapture.MWCAP_VIDEO_INPUT_TYPE = LibMWCapture.MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_NONE
		lv = LibMWCapture.MWGetVideoInputSource(GetChannel.Channel, mwav)
		If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
			' Kinds not listed here fall through to Undefined, as a failed call does.
			Select Case mwav >> 8
				Case 8
					Return AVSDK.AVVideoConnector.Component
				Case 16
					Return AVSDK.AVVideoConnector.Composite
				Case 1
					Return AVSDK.AVVideoConnector.HDMI
				Case 2
					Return AVSDK.AVVideoConnector.VGA
				Case 4
					Return AVSDK.AVVideoConnector.SDI
				Case 32
					Return AVSDK.AVVideoConnector.Svideo
			End Select
		End If
		Return AVSDK.AVVideoConnector.Undefined
	End Function

	''' <summary>
	''' The format is fixed at 8 channels of 32-bit integers, which matches the eight-sample groups
	''' and the 32-byte sample size the stream uses. Only the rate varies.
	''' </summary>
	Public Overrides Function GetAudioFormat() As AVSDK.AVAudioFormat
		Return New AVSDK.AVAudioFormat With {
			.BitRate = 32,
			.Float = False,
			.SampleRate = m_SampleRate,
			.Channels = 8
		}
	End Function


	''' <summary>
	''' Uses two calls: the first passes Nothing to learn the count, and the second fills an array
	''' of that size. Embedded is added at most once, even when several inputs decode to it.
	''' </summary>
	Public Overrides Function GetSupportedAudioConnectors() As AVSDK.AVAudioConnector()
		Dim lst As New List(Of AVSDK.AVAudioConnector)
		Dim numvalue As UInt32 = 0
		Dim lv As Integer = LibMWCapture.MWGetAudioInputSourceArray(GetChannel.Channel, Nothing, numvalue)
		If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
			Dim mwarr As LibMWCapture.MWCAP_AUDIO_INPUT_TYPE() = New LibMWCapture.MWCAP_AUDIO_INPUT_TYPE(numvalue - 1) {}
			lv = LibMWCapture.MWGetAudioInputSourceArray(GetChannel.Channel, mwarr, numvalue)
			If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
				For Each mwav As LibMWCapture.MWCAP_AUDIO_INPUT_TYPE In mwarr
					Select Case mwav >> 8
						Case 4
							lst.Add(AVSDK.AVAudioConnector.Line)
						Case 8
							lst.Add(AVSDK.AVAudioConnector.Microphone)
						Case Else
							If Not lst.Contains(AVSDK.AVAudioConnector.Embedded) Then
								lst.Add(AVSDK.AVAudioConnector.Embedded)
							End If
					End Select
				Next
			End If
		End If
		Return lst.ToArray
	End Function

	''' <summary>
	''' Expects the owning device to be a MagewellDevice; DirectCast throws InvalidCastException for
	''' any other type.
	''' </summary>
	Private Function GetInfo() As MWInfo
		Return DirectCast(m_Device, MagewellDevice).Info
	End Function

	''' <summary>
	''' Uses the same two-call pattern as the audio list. Unknown kinds are skipped and repeated
	''' kinds are not filtered.
	''' </summary>
	Public Overrides Function GetSupportedVideoConnectors() As AVSDK.AVVideoConnector()
		Dim lst As New List(Of AVSDK.AVVideoConnector)
		Dim numvalue As UInt32 = 0
		Dim lv As Integer = LibMWCapture.MWGetVideoInputSourceArray(GetChannel.Channel, Nothing, numvalue)
		If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
			Dim mwarr As LibMWCapture.MWCAP_VIDEO_INPUT_TYPE() = New LibMWCapture.MWCAP_VIDEO_INPUT_TYPE(numvalue - 1) {}
			lv = LibMWCapture.MWGetVideoInputSourceArray(GetChannel.Channel, mwarr, numvalue)
			If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
				For Each mwav As LibMWCapture.MWCAP_VIDEO_INPUT_TYPE In mwarr
					Select Case mwav >> 8
						Case 8
							lst.Add(AVSDK.AVVideoConnector.Component)
						Case 16
							lst.Add(AVSDK.AVVideoConnector.Composite)
						Case 1
							lst.Add(AVSDK.AVVideoConnector.HDMI)
						Case 4
							lst.Add(AVSDK.AVVideoConnector.SDI)
						Case 2
							lst.Add(AVSDK.AVVideoConnector.VGA)
						Case 32
							lst.Add(AVSDK.AVVideoConnector.Svideo)
					End Select
				Next
			End If
		End If
		Return lst.ToArray
	End Function


End Class
