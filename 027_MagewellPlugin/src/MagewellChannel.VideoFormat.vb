Partial Public Class MagewellChannel
	Inherits AVSDK.AVChannel

	Public Overrides ReadOnly Property Name As String
		Get
			Return m_Device.Name
		End Get
	End Property

	''' <summary>
	''' Also refreshes the audio sample rate. The rate is taken only for LPCM audio with a positive
	''' rate; otherwise the previous value stays.
	''' </summary>
	Public Overrides Sub SetVideoFormat(fmt As AVSDK.AVVideoFormat)
		m_Format = fmt
		Dim lvv As Integer
		Dim aiStatus As New LibMWCapture.MWCAP_AUDIO_SIGNAL_STATUS
		lvv = LibMWCapture.MWGetAudioSignalStatus(GetChannel.Channel, aiStatus)
		If lvv = LibMWCapture.MWCAP_RETURN_SUCCESS AndAlso aiStatus.bLPCM = 1 AndAlso aiStatus.dwSampleRate > 0 Then
			m_SampleRate = aiStatus.dwSampleRate
		End If
	End Sub

	Public Overrides Function HasFormatChanged(ByRef newFormat As AVSDK.AVVideoFormat) As Boolean
		Dim fmt As New AVSDK.AVVideoFormat
		If GetVideoFormatInternal(fmt) Then
			' Only size, frame rate and field format count as a change. The new format is stored,
			' so the next call compares against it.
			If fmt.Dimensions <> m_Format.Dimensions Or Not (fmt.FrameRate = m_Format.FrameRate) Or Not (fmt.FieldFormat = m_Format.FieldFormat) Then
				newFormat = fmt
				m_Format = fmt
				Return True
			End If
		End If
		Return False
	End Function

	''' <summary>
	''' The current input signal, in the colour space last set; the set format when no signal is
	''' locked.
	''' </summary>
	Public Overrides Function GetVideoFormat() As AVSDK.AVVideoFormat
		Dim fmt As New AVSDK.AVVideoFormat
		If GetVideoFormatInternal(fmt) Then
			Return fmt
		End If
		Return m_Format
	End Function

	''' <summary>
	''' Reads the signal status; False when no signal is locked. The rate comes from the frame
	''' duration in 100 ns units, rounded to two places so that 29.97 and 59.94 compare exactly.
	''' </summary>
	Private Function GetVideoFormatInternal(ByRef fmt As AVSDK.AVVideoFormat) As Boolean
		Dim status As New LibMWCapture.MWCAP_VIDEO_SIGNAL_STATUS
		If LibMWCapture.MWGetVideoSignalStatus(GetChannel.Channel, status) <> LibMWCapture.MWCAP_RETURN_SUCCESS OrElse status.state <> LibMWCapture.MWCAP_VIDEO_SIGNAL_STATE.MWCAP_VIDEO_SIGNAL_LOCKED OrElse status.dwFrameDuration = 0 Then
			Return False
		End If
		fmt.Dimensions = New Drawing.Size(status.cx, status.cy)
		fmt.FrameRate = CSng(Math.Round(10000000.0 / status.dwFrameDuration, 2))
		fmt.FieldFormat = If(status.bInterlaced, AVSDK.AVFieldFormat.Interlaced, AVSDK.AVFieldFormat.Progressive)
		' The stream captures BGRA for RGB32 and UYVY for every other colour space.
		fmt.ColorSpace = m_Format.ColorSpace
		fmt.Stride = status.cx * If(fmt.ColorSpace = AVSDK.AVColorSpace.RGB32, 4, 2)
		Return True
	End Function

	Public Overrides ReadOnly Property ChangeDetection As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property SignalDetect As Boolean
		Get
			Return True
		End Get
	End Property

	Public Sub New(dev As MagewellDevice)
		MyBase.New(dev)
	End Sub

End Class
