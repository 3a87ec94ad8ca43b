' Stand-in for the capture-card SDK binding LibMWCapture: simulates one card with one HDMI input.
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Global

    ''' <summary>
    ''' The simulated input keeps a signal (size, frame duration, interlace) that SetSignal changes.
    ''' Once capture starts, a thread marks a frame buffered every frame duration and signals the
    ''' notification events; captures paint moving colour bars into the caller's memory, and audio is
    ''' a tone per channel made from the time since audio capture started.
    ''' </summary>
    Public Class LibMWCapture

        Public Const MWCAP_RETURN_SUCCESS As Integer = 0
        Private Const MWCAP_RETURN_ERROR As Integer = 1
        Private Const MWCAP_RETURN_INVALID_PARAMS As Integer = 2
        Public Const MWCAP_NOTIFY_VIDEO_FRAME_BUFFERED As ULong = &H20UL
        Public Const MWFOURCC_UYVY As UInteger = &H59565955UI
        Public Const MWFOURCC_BGRA As UInteger = &H41524742UI

        Public Enum MWCAP_VIDEO_INPUT_TYPE As UInteger
            MWCAP_VIDEO_INPUT_TYPE_NONE = 0
            MWCAP_VIDEO_INPUT_TYPE_HDMI = 1
            MWCAP_VIDEO_INPUT_TYPE_VGA = 2
            MWCAP_VIDEO_INPUT_TYPE_SDI = 4
            MWCAP_VIDEO_INPUT_TYPE_COMPONENT = 8
            MWCAP_VIDEO_INPUT_TYPE_CVBS = &H10
            MWCAP_VIDEO_INPUT_TYPE_YC = &H20
        End Enum

        Public Enum MWCAP_AUDIO_INPUT_TYPE As UInteger
            MWCAP_AUDIO_INPUT_TYPE_NONE = 0
            MWCAP_AUDIO_INPUT_TYPE_HDMI = 1
            MWCAP_AUDIO_INPUT_TYPE_SDI = 2
            MWCAP_AUDIO_INPUT_TYPE_LINE_IN = 4
            MWCAP_AUDIO_INPUT_TYPE_MIC_IN = 8
        End Enum

        Public Enum MWCAP_VIDEO_FRAME_STATE
            MWCAP_VIDEO_FRAME_STATE_INITIAL = 0
            MWCAP_VIDEO_FRAME_STATE_BUFFERED = 1
        End Enum

        Public Enum MWCAP_VIDEO_SIGNAL_STATE
            MWCAP_VIDEO_SIGNAL_NONE = 0
            MWCAP_VIDEO_SIGNAL_LOCKED = 1
        End Enum

        Public Enum MWCAP_VIDEO_DEINTERLACE_MODE
            MWCAP_VIDEO_DEINTERLACE_WEAVE = 0
        End Enum

        Public Enum MWCAP_VIDEO_ASPECT_RATIO_CONVERT_MODE
            MWCAP_VIDEO_ASPECT_RATIO_IGNORE = 0
        End Enum

        Public Enum MWCAP_VIDEO_COLOR_FORMAT
            MWCAP_VIDEO_COLOR_FORMAT_UNKNOWN = 0
        End Enum

        Public Enum MWCAP_VIDEO_QUANTIZATION_RANGE
            MWCAP_VIDEO_QUANTIZATION_UNKNOWN = 0
        End Enum

        Public Enum MWCAP_VIDEO_SATURATION_RANGE
            MWCAP_VIDEO_SATURATION_UNKNOWN = 0
        End Enum

        ''' <summary>
        ''' These structures hold only the few fields the stub fills, far fewer than the SDK's
        ''' structures of the same names.
        ''' </summary>
        Public Structure MWCAP_CHANNEL_INFO
            Public byBoardIndex As Byte
            Public byChannelIndex As Byte
            Public szProductName As String
        End Structure

        Public Structure MWCAP_AUDIO_SIGNAL_STATUS
            Public bLPCM As Byte
            Public dwSampleRate As UInteger
        End Structure

        Public Structure MWCAP_VIDEO_SIGNAL_STATUS
            Public state As MWCAP_VIDEO_SIGNAL_STATE
            Public cx As Integer
            Public cy As Integer
            Public bInterlaced As Boolean
            ''' <summary>
            ''' 100 ns units.
            ''' </summary>
            Public dwFrameDuration As UInteger
        End Structure

        Public Structure MWCAP_VIDEO_BUFFER_INFO
            Public iNewestBufferedFullFrame As Byte
        End Structure

        Public Structure MWCAP_VIDEO_FRAME_INFO
            Public state As MWCAP_VIDEO_FRAME_STATE
            Public allFieldStartTimes1 As Long
        End Structure

        ''' <summary>
        ''' 192 sample frames of 8 channels; samples sit in the upper bits of each 32-bit value.
        ''' </summary>
        Public Structure MWCAP_AUDIO_CAPTURE_FRAME
            Public adwSamples As Integer()
            Public iFrame As UInteger
            Public cFrameCount As UInteger
            Public llTimestamp As Long
        End Structure

        Public Structure MWHANDLE64
            Public HANDLE As ULong
        End Structure

        Private Const DEVICE_PATH As String = "mwsim:0-0"
        Private Const FRAME_SLOTS As Integer = 4
        Private Const AUDIO_FRAME_SAMPLES As Integer = 192
        Private Const AUDIO_CHANNELS As Integer = 8
        Private Const AUDIO_RATE As Integer = 48000
        Private Const AUDIO_BACKLOG As Integer = 256
        ''' <summary>
        ''' Red, green and blue of white, yellow, cyan, green, magenta, red, blue and black bars.
        ''' </summary>
        Private Shared ReadOnly BARS As Integer(,) = {{191, 191, 191}, {191, 191, 0}, {0, 191, 191}, {0, 191, 0}, {191, 0, 191}, {191, 0, 0}, {0, 0, 191}, {0, 0, 0}}

        Private Shared ReadOnly m_Lock As New Object
        Private Shared ReadOnly m_Clock As Stopwatch = Stopwatch.StartNew()
        Private Shared m_Signal As New MWCAP_VIDEO_SIGNAL_STATUS With {.state = MWCAP_VIDEO_SIGNAL_STATE.MWCAP_VIDEO_SIGNAL_LOCKED, .cx = 1920, .cy = 1080, .dwFrameDuration = 400000}
        Private Shared m_VideoSource As MWCAP_VIDEO_INPUT_TYPE = CType(MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_HDMI << 8, MWCAP_VIDEO_INPUT_TYPE)
        Private Shared m_AudioSource As MWCAP_AUDIO_INPUT_TYPE = CType(MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_HDMI << 8, MWCAP_AUDIO_INPUT_TYPE)
        Private Shared ReadOnly m_VideoSources As MWCAP_VIDEO_INPUT_TYPE() = {CType(MWCAP_VIDEO_INPUT_TYPE.MWCAP_VIDEO_INPUT_TYPE_HDMI << 8, MWCAP_VIDEO_INPUT_TYPE)}
        Private Shared ReadOnly m_AudioSources As MWCAP_AUDIO_INPUT_TYPE() = {CType(MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_HDMI << 8, MWCAP_AUDIO_INPUT_TYPE), CType(MWCAP_AUDIO_INPUT_TYPE.MWCAP_AUDIO_INPUT_TYPE_LINE_IN << 8, MWCAP_AUDIO_INPUT_TYPE)}
        Private Shared ReadOnly m_Handles As New Dictionary(Of IntPtr, SimChannel)
        Private Shared m_NextHandle As Integer = 0

        ''' <summary>
        ''' One open handle: its capture event, notification, frame slots and audio position.
        ''' </summary>
        Private Class SimChannel
            Public CaptureEvent As EventWaitHandle
            Public NotifyEvent As EventWaitHandle
            Public NotifyFlags As ULong
            Public NotifyStatus As ULong
            Public FrameThread As Thread
            Public FrameStop As Boolean
            Public FrameCount As Long
            Public SlotTimes(FRAME_SLOTS - 1) As Long
            Public AudioStart As Long = -1
            Public AudioRead As Long
            Public AudioSetIndex As UInteger
            Public AudioSetSize As UInteger
        End Class

        ''' <summary>
        ''' Changes the simulated input signal; a zero size means no signal.
        ''' </summary>
        Public Shared Sub SetSignal(cx As Integer, cy As Integer, dwFrameDuration As UInteger, bInterlaced As Boolean)
            SyncLock m_Lock
                m_Signal.cx = cx
                m_Signal.cy = cy
                m_Signal.dwFrameDuration = dwFrameDuration
                m_Signal.bInterlaced = bInterlaced
                m_Signal.state = If(cx > 0 AndAlso cy > 0, MWCAP_VIDEO_SIGNAL_STATE.MWCAP_VIDEO_SIGNAL_LOCKED, MWCAP_VIDEO_SIGNAL_STATE.MWCAP_VIDEO_SIGNAL_NONE)
            End SyncLock
        End Sub

        Private Shared Function Now100ns() As Long
            Return m_Clock.ElapsedTicks * 10000000L \ Stopwatch.Frequency
        End Function

        Private Shared Function Find(hChannel As IntPtr) As SimChannel
            SyncLock m_Lock
                Dim ch As SimChannel = Nothing
                m_Handles.TryGetValue(hChannel, ch)
                Return ch
            End SyncLock
        End Function

        ''' <summary>
        ''' An event that signals the caller's wait handle.
        ''' </summary>
        Private Shared Function WrapHandle(h As SafeWaitHandle) As EventWaitHandle
            Dim ev As New EventWaitHandle(False, EventResetMode.AutoReset)
            ev.SafeWaitHandle = h
            Return ev
        End Function

        ''' <summary>
        ''' Always succeeds with no setup, whatever hardware is present, whereas the SDK's result
        ''' depends on its driver.
        ''' </summary>
        Public Shared Function MWCaptureInitInstance() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Fixed at the one simulated channel, whereas the SDK counts the capture channels actually
        ''' installed.
        ''' </summary>
        Public Shared Function MWGetChannelCount() As Integer
            Return 1
        End Function

        Public Shared Function MWGetChannelInfoByIndex(nIndex As Integer, ByRef pChannelInfo As MWCAP_CHANNEL_INFO) As Integer
            If nIndex <> 0 Then Return MWCAP_RETURN_INVALID_PARAMS
            pChannelInfo.byBoardIndex = 0
            pChannelInfo.byChannelIndex = 0
            pChannelInfo.szProductName = "Simulated HDMI Capture"
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetDevicePath(nIndex As Integer, pDevicePath As StringBuilder) As Integer
            If nIndex <> 0 Then Return MWCAP_RETURN_INVALID_PARAMS
            pDevicePath.Clear().Append(DEVICE_PATH)
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWOpenChannelByPath(pszDevicePath As String) As IntPtr
            If pszDevicePath <> DEVICE_PATH Then Return IntPtr.Zero
            SyncLock m_Lock
                m_NextHandle += 1
                Dim h As New IntPtr(m_NextHandle)
                m_Handles.Add(h, New SimChannel)
                Return h
            End SyncLock
        End Function

        Public Shared Sub MWCloseChannel(hChannel As IntPtr)
            MWStopVideoCapture(hChannel)
            SyncLock m_Lock
                m_Handles.Remove(hChannel)
            End SyncLock
        End Sub

        Public Shared Function MWGetVideoInputSource(hChannel As IntPtr, ByRef pdwSource As MWCAP_VIDEO_INPUT_TYPE) As Integer
            If Find(hChannel) Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            pdwSource = m_VideoSource
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWSetVideoInputSource(hChannel As IntPtr, dwSource As MWCAP_VIDEO_INPUT_TYPE) As Integer
            If Find(hChannel) Is Nothing OrElse Array.IndexOf(m_VideoSources, dwSource) < 0 Then Return MWCAP_RETURN_INVALID_PARAMS
            m_VideoSource = dwSource
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetAudioInputSource(hChannel As IntPtr, ByRef pdwSource As MWCAP_AUDIO_INPUT_TYPE) As Integer
            If Find(hChannel) Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            pdwSource = m_AudioSource
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWSetAudioInputSource(hChannel As IntPtr, dwSource As MWCAP_AUDIO_INPUT_TYPE) As Integer
            If Find(hChannel) Is Nothing OrElse Array.IndexOf(m_AudioSources, dwSource) < 0 Then Return MWCAP_RETURN_INVALID_PARAMS
            m_AudioSource = dwSource
            Return MWCAP_RETURN_SUCCESS
        End Function

        ''' <summary>
        ''' With no array, only the count is given; otherwise up to pdwCount entries are filled.
        ''' </summary>
        Public Shared Function MWGetVideoInputSourceArray(hChannel As IntPtr, pdwInputSource As MWCAP_VIDEO_INPUT_TYPE(), ByRef pdwCount As UInteger) As Integer
            Return CopySources(hChannel, m_VideoSources, pdwInputSource, pdwCount)
        End Function

        Public Shared Function MWGetAudioInputSourceArray(hChannel As IntPtr, pdwInputSource As MWCAP_AUDIO_INPUT_TYPE(), ByRef pdwCount As UInteger) As Integer
            Return CopySources(hChannel, m_AudioSources, pdwInputSource, pdwCount)
        End Function

        Private Shared Function CopySources(Of T)(hChannel As IntPtr, sources As T(), dest As T(), ByRef count As UInteger) As Integer
            If Find(hChannel) Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            If dest IsNot Nothing Then
                Dim n As Integer = CInt(Math.Min(Math.Min(count, CUInt(sources.Length)), CUInt(dest.Length)))
                Array.Copy(sources, dest, n)
                count = CUInt(n)
            Else
                count = CUInt(sources.Length)
            End If
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetAudioSignalStatus(hChannel As IntPtr, ByRef pSignalStatus As MWCAP_AUDIO_SIGNAL_STATUS) As Integer
            If Find(hChannel) Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            pSignalStatus.bLPCM = 1
            ' LPCM at 48000 Hz is reported whatever the signal, while the SDK reports the input's
            ' actual audio format.
            pSignalStatus.dwSampleRate = AUDIO_RATE
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetVideoSignalStatus(hChannel As IntPtr, ByRef pSignalStatus As MWCAP_VIDEO_SIGNAL_STATUS) As Integer
            If Find(hChannel) Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                pSignalStatus = m_Signal
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWStartVideoCapture(hChannel As IntPtr, hEvent As SafeWaitHandle) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing OrElse ch.FrameThread IsNot Nothing Then Return MWCAP_RETURN_ERROR
            ch.CaptureEvent = WrapHandle(hEvent)
            ch.FrameStop = False
            ch.FrameThread = New Thread(Sub() FrameLoop(ch))
            ch.FrameThread.IsBackground = True
            ch.FrameThread.Start()
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWStopVideoCapture(hChannel As IntPtr) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            If ch.FrameThread IsNot Nothing Then
                ch.FrameStop = True
                ch.FrameThread.Join()
                ch.FrameThread = Nothing
                ch.CaptureEvent = Nothing
            End If
            Return MWCAP_RETURN_SUCCESS
        End Function

        ''' <summary>
        ''' Buffers one frame every frame duration of the current signal and raises the buffered
        ''' notification; with no signal it waits.
        ''' </summary>
        Private Shared Sub FrameLoop(ch As SimChannel)
            Dim due As Long = Now100ns()
            While Not ch.FrameStop
                Dim duration As Long
                Dim locked As Boolean
                SyncLock m_Lock
                    duration = m_Signal.dwFrameDuration
                    locked = m_Signal.state = MWCAP_VIDEO_SIGNAL_STATE.MWCAP_VIDEO_SIGNAL_LOCKED
                End SyncLock
                If Not locked Then
                    ' No signal: nothing is buffered until one returns.
                    Thread.Sleep(40)
                    due = Now100ns()
                    Continue While
                End If
                due += duration
                Dim wait As Long = (due - Now100ns()) \ 10000
                If wait > 0 Then Thread.Sleep(CInt(wait))
                Dim ev As EventWaitHandle = Nothing
                SyncLock m_Lock
                    ch.FrameCount += 1
                    ch.SlotTimes(CInt(ch.FrameCount Mod FRAME_SLOTS)) = Now100ns()
                    ' Only the frame-buffered bit is ever raised here. SetSignal and input-source
                    ' changes raise no notification, unlike the SDK, which has bits for signal and
                    ' input changes.
                    If (ch.NotifyFlags And MWCAP_NOTIFY_VIDEO_FRAME_BUFFERED) <> 0 Then
                        ch.NotifyStatus = ch.NotifyStatus Or MWCAP_NOTIFY_VIDEO_FRAME_BUFFERED
                        ev = ch.NotifyEvent
                    End If
                End SyncLock
                If ev IsNot Nothing Then ev.Set()
            End While
        End Sub

        Public Shared Function MWStartAudioCapture(hChannel As IntPtr) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                ch.AudioStart = Now100ns()
                ch.AudioRead = 0
                ch.AudioSetSize = 0
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWStopAudioCapture(hChannel As IntPtr) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            ch.AudioStart = -1
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWRegisterNotify(hChannel As IntPtr, hEvent As SafeWaitHandle, dwEnableBits As ULong) As MWHANDLE64
            Dim ch As SimChannel = Find(hChannel)
            Dim result As New MWHANDLE64
            If ch Is Nothing Then Return result
            SyncLock m_Lock
                ' Each channel keeps one notification: a second registration replaces the first,
                ' and the handle returned is the channel handle itself. The SDK instead gives each
                ' registration its own handle.
                ch.NotifyEvent = WrapHandle(hEvent)
                ch.NotifyFlags = dwEnableBits
                ch.NotifyStatus = 0
            End SyncLock
            result.HANDLE = CULng(hChannel.ToInt64())
            Return result
        End Function

        Public Shared Function MWUnregisterNotify(hChannel As IntPtr, hNotify As MWHANDLE64) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing OrElse hNotify.HANDLE <> CULng(hChannel.ToInt64()) Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                ch.NotifyEvent = Nothing
                ch.NotifyFlags = 0
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        ''' <summary>
        ''' Returns the bits raised since the last call and clears them.
        ''' </summary>
        Public Shared Function MWGetNotifyStatus(hChannel As IntPtr, hNotify As MWHANDLE64, ByRef pullStatus As ULong) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing OrElse hNotify.HANDLE <> CULng(hChannel.ToInt64()) Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                pullStatus = ch.NotifyStatus
                ch.NotifyStatus = 0
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetVideoBufferInfo(hChannel As IntPtr, ByRef pVideoBufferInfo As MWCAP_VIDEO_BUFFER_INFO) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                pVideoBufferInfo.iNewestBufferedFullFrame = CByte(ch.FrameCount Mod FRAME_SLOTS)
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWGetVideoFrameInfo(hChannel As IntPtr, i As Byte, ByRef pVideoFrameInfo As MWCAP_VIDEO_FRAME_INFO) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing OrElse i >= FRAME_SLOTS Then Return MWCAP_RETURN_INVALID_PARAMS
            SyncLock m_Lock
                Dim t As Long = ch.SlotTimes(i)
                pVideoFrameInfo.allFieldStartTimes1 = t
                pVideoFrameInfo.state = If(t > 0, MWCAP_VIDEO_FRAME_STATE.MWCAP_VIDEO_FRAME_STATE_BUFFERED, MWCAP_VIDEO_FRAME_STATE.MWCAP_VIDEO_FRAME_STATE_INITIAL)
            End SyncLock
            Return MWCAP_RETURN_SUCCESS
        End Function

        Public Shared Function MWPinVideoBuffer(hChannel As IntPtr, pbFrame As IntPtr, cbFrame As Integer) As Integer
            ' Nothing is pinned: the call only checks its arguments, unlike the SDK, which locks
            ' the buffer's memory for capture.
            Return If(Find(hChannel) Is Nothing OrElse pbFrame = IntPtr.Zero, MWCAP_RETURN_INVALID_PARAMS, MWCAP_RETURN_SUCCESS)
        End Function

        Public Shared Function MWUnpinVideoBuffer(hChannel As IntPtr, pbFrame As IntPtr) As Integer
            Return If(Find(hChannel) Is Nothing, MWCAP_RETURN_INVALID_PARAMS, MWCAP_RETURN_SUCCESS)
        End Function

        ''' <summary>
        ''' Paints slot iFrame as colour bars, shifted by the frame count, at cx by cy in the given
        ''' four-character format and stride, then signals the capture event. The processing
        ''' arguments after cy are taken as given.
        ''' </summary>
        Public Shared Function MWCaptureVideoFrameToVirtualAddressEx(hChannel As IntPtr, iFrame As Integer, pbFrame As IntPtr, cbFrame As Integer, cbStride As UInteger, bBottomUp As Integer, pvContext As IntPtr, dwFOURCC As UInteger, cx As Integer, cy As Integer,
                                                                    dwProcessSwitchs As UInteger, cyParitalNotify As Integer, hOSDImage As IntPtr, pOSDRects As IntPtr, cOSDRects As Integer, sContrast As Short, sBrightness As Short, sSaturation As Short, sHue As Short,
                                                                    deinterlaceMode As MWCAP_VIDEO_DEINTERLACE_MODE, aspectRatioConvertMode As MWCAP_VIDEO_ASPECT_RATIO_CONVERT_MODE, pRectSrc As IntPtr, pRectDest As IntPtr, nAspectX As Integer, nAspectY As Integer,
                                                                    colorFormat As MWCAP_VIDEO_COLOR_FORMAT, quantRange As MWCAP_VIDEO_QUANTIZATION_RANGE, satRange As MWCAP_VIDEO_SATURATION_RANGE) As Integer
            Dim ch As SimChannel = Find(hChannel)
            Dim bpp As Integer = If(dwFOURCC = MWFOURCC_BGRA, 4, If(dwFOURCC = MWFOURCC_UYVY, 2, 0))
            If ch Is Nothing OrElse ch.CaptureEvent Is Nothing OrElse bpp = 0 OrElse cx <= 0 OrElse cy <= 0 OrElse cbStride < cx * bpp OrElse CLng(cbStride) * cy > cbFrame Then
                Return MWCAP_RETURN_INVALID_PARAMS
            End If
            ' The frame is painted on the calling thread and the event is set before returning,
            ' whereas the SDK captures asynchronously and sets the event when done. iFrame,
            ' bBottomUp and pvContext are not used, so every row gets the same bars whatever slot
            ' is asked for.
            Dim shift As Integer = CInt(ch.FrameCount Mod 8)
            Dim row(CInt(cbStride) - 1) As Byte
            For x As Integer = 0 To cx - 1 Step 2
                Dim bar As Integer = ((x * 8 \ cx) + shift) Mod 8
                Dim r As Integer = BARS(bar, 0), g As Integer = BARS(bar, 1), b As Integer = BARS(bar, 2)
                If bpp = 4 Then
                    For p As Integer = x To Math.Min(x + 1, cx - 1)
                        row(p * 4) = CByte(b) : row(p * 4 + 1) = CByte(g) : row(p * 4 + 2) = CByte(r) : row(p * 4 + 3) = 255
                    Next
                Else
                    Dim yv As Integer = (66 * r + 129 * g + 25 * b + 128) \ 256 + 16
                    Dim u As Integer = (-38 * r - 74 * g + 112 * b + 128) \ 256 + 128
                    Dim v As Integer = (112 * r - 94 * g - 18 * b + 128) \ 256 + 128
                    row(x * 2) = CByte(u) : row(x * 2 + 1) = CByte(yv) : row(x * 2 + 2) = CByte(v) : row(x * 2 + 3) = CByte(yv)
                End If
            Next
            For y As Integer = 0 To cy - 1
                Marshal.Copy(row, 0, New IntPtr(pbFrame.ToInt64() + CLng(y) * cbStride), row.Length)
            Next
            ch.CaptureEvent.Set()
            Return MWCAP_RETURN_SUCCESS
        End Function

        ''' <summary>
        ''' Gives the next 192 sample frames made since audio capture started, or an error when none
        ''' is due yet. iFrame counts through the set of frames that were due at the first read of
        ''' the set, and cFrameCount is that set's size.
        ''' </summary>
        Public Shared Function MWCaptureAudioFrame(hChannel As IntPtr, ByRef pAudioCaptureFrame As MWCAP_AUDIO_CAPTURE_FRAME) As Integer
            Dim ch As SimChannel = Find(hChannel)
            If ch Is Nothing OrElse ch.AudioStart < 0 Then Return MWCAP_RETURN_INVALID_PARAMS
            Dim first As Long
            SyncLock m_Lock
                Dim made As Long = (Now100ns() - ch.AudioStart) * AUDIO_RATE \ 10000000L \ AUDIO_FRAME_SAMPLES
                If made - ch.AudioRead > AUDIO_BACKLOG Then ch.AudioRead = made - AUDIO_BACKLOG
                If made <= ch.AudioRead Then Return MWCAP_RETURN_ERROR
                If ch.AudioSetSize = 0 Then
                    ch.AudioSetSize = CUInt(made - ch.AudioRead)
                    ch.AudioSetIndex = 0
                End If
                pAudioCaptureFrame.iFrame = ch.AudioSetIndex
                pAudioCaptureFrame.cFrameCount = ch.AudioSetSize
                ch.AudioSetIndex += 1UI
                If ch.AudioSetIndex >= ch.AudioSetSize Then ch.AudioSetSize = 0
                first = ch.AudioRead * AUDIO_FRAME_SAMPLES
                ch.AudioRead += 1
                pAudioCaptureFrame.llTimestamp = ch.AudioStart + first * 10000000L \ AUDIO_RATE
            End SyncLock
            Dim samples(AUDIO_FRAME_SAMPLES * AUDIO_CHANNELS - 1) As Integer
            For s As Integer = 0 To AUDIO_FRAME_SAMPLES - 1
                For c As Integer = 0 To AUDIO_CHANNELS - 1
                    ' Channel c is a tone of 250 * (c + 1) Hz at a quarter of full scale.
                    samples(s * AUDIO_CHANNELS + c) = CInt(Math.Sin(2 * Math.PI * 250 * (c + 1) * (first + s) / AUDIO_RATE) * (Integer.MaxValue / 4))
                Next
            Next
            pAudioCaptureFrame.adwSamples = samples
            Return MWCAP_RETURN_SUCCESS
        End Function
    End Class

End Namespace
