' Captures video frames and their audio from one channel on a background thread. The thread fills
' a fixed pool of two buffer pairs, which move between a free write queue and a filled read queue.
' For each new frame the thread takes a free pair, copies the newest buffered frame into it,
' drains the available audio and posts the pair for Receive. Receive hands out one pair at a time
' and frees the previous one on its next call. StartStream needs the notify event that the
' constructor creates. StopStream joins the thread before releasing capture resources.
Imports System.Threading

Public Class MagewellStream
	Inherits AVSDK.AVStream

	''' <summary>
	''' Video and audio for one captured frame travel together, and Memory owns the aligned block
	''' behind Video.MemoryPtr.
	''' </summary>
	Private Class BufferPair
		Public Video As AVSDK.AVBuffer
		Public Audio As AVSDK.AVBuffer
		Public Memory As AlignedMemory
	End Class

	''' <summary>
	''' Upper bound 1 gives two pairs, so the consumer can hold one while the thread fills the
	''' other.
	''' </summary>
	Private m_Buffer As BufferPair() = New BufferPair(1) {}

	Private Const BUFFER_ALIGNMENT As Integer = 4096
	Private Const TIMEOUT_MS As Integer = 200
	Private m_CaptureEvent As EventWaitHandle
	Private m_NotifyEvent As EventWaitHandle
	Private m_Handle As IntPtr
	Private m_NotifyHandle As LibMWCapture.MWHANDLE64
	''' <summary>
	''' Scratch space where one audio frame's reordered samples wait before they are copied; only
	''' the receive thread writes to it.
	''' </summary>
	Private m_TempAudio(1536 - 1) As Integer

	''' <summary>
	''' Shared by every instance, so a second stream on the same channel name is refused.
	''' </summary>
	Private Shared m_Streams As New List(Of MagewellStream)

	Private m_Thread As Thread
	Private m_ThreadExit As Boolean = False
	''' <summary>
	''' Filled pairs wait here for Receive; access to each queue is locked on the queue itself.
	''' </summary>
	Private m_ReadQueue As New Queue(Of BufferPair)
	''' <summary>
	''' Free pairs that the receive thread may fill.
	''' </summary>
	Private m_WriteQueue As New Queue(Of BufferPair)
	Private m_ReadReady As New AutoResetEvent(False)

	Public Overrides Sub StartStream()
		' Every pair not held by the consumer is handed back as free before capture restarts.
		m_WriteQueue.Clear()
		m_ReadQueue.Clear()
		For Each db As BufferPair In m_Buffer
			If db IsNot m_Current Then m_WriteQueue.Enqueue(db)
		Next
		' Capture starts once and stays started until StopStream clears the event. A return of
		' zero counts as success, and video must start before audio is attempted.
		If m_CaptureEvent Is Nothing Then
			m_CaptureEvent = New EventWaitHandle(False, EventResetMode.AutoReset)
			Dim lv As Integer = LibMWCapture.MWStartVideoCapture(m_Handle, m_CaptureEvent.SafeWaitHandle)
			If lv = 0 Then
				lv = LibMWCapture.MWStartAudioCapture(m_Handle)
				If lv = 0 Then
					' Registers only for buffered-video notifications, which signal the event the
					' constructor created.
					m_NotifyHandle = LibMWCapture.MWRegisterNotify(m_Handle, m_NotifyEvent.SafeWaitHandle, LibMWCapture.MWCAP_NOTIFY_VIDEO_FRAME_BUFFERED)
				Else
					Throw New MagewellException("Could not start Magewell Audio Capture: " & lv)
				End If
			Else
				Throw New MagewellException("Could not start Magewell Video Capture: " & lv)
			End If
		End If
		If m_Thread Is Nothing Then
			m_ThreadExit = False
			m_Thread = New Thread(AddressOf _ReceiveThread)
			m_Thread.IsBackground = True
			m_Thread.Start()
		End If
	End Sub

	''' <summary>
	''' Any exception in a pass is swallowed; the loop pauses 200 ms and continues until
	''' m_ThreadExit is set.
	''' </summary>
	Private Sub _ReceiveThread()
		While Not m_ThreadExit
			Try
				ReceiveInternal()
			Catch ex As Exception
				Thread.Sleep(TIMEOUT_MS)
			End Try
		End While
	End Sub

	Public Overrides Sub StopStream()
		If m_Thread IsNot Nothing Then
			m_ThreadExit = True
			m_Thread.Join()
			m_Thread = Nothing
		End If
		' Setting the handle to Nothing resets the structure, so HANDLE reads zero and a repeated
		' StopStream skips the unregister.
		If m_NotifyHandle.HANDLE <> 0 Then
			LibMWCapture.MWUnregisterNotify(m_Handle, m_NotifyHandle)
			m_NotifyHandle = Nothing
		End If
		If m_CaptureEvent IsNot Nothing Then
			Dim lv As Integer = LibMWCapture.MWStopVideoCapture(m_Handle)
			lv = LibMWCapture.MWStopAudioCapture(m_Handle)
			m_CaptureEvent.Close()
			m_CaptureEvent = Nothing
		End If

	End Sub
	''' <summary>
	''' One pass waits up to 200 ms for a notification and handles at most one frame.
	''' </summary>
	Private Sub ReceiveInternal()
		Dim lv As Integer
		If m_NotifyEvent.WaitOne(TIMEOUT_MS) Then
			Dim mwstat As UInt64 = 0
			lv = LibMWCapture.MWGetNotifyStatus(m_Handle, m_NotifyHandle, mwstat)
			If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
				' True only when every bit of the flag is already set in mwstat.
				If mwstat = (mwstat Or LibMWCapture.MWCAP_NOTIFY_VIDEO_FRAME_BUFFERED) Then
					Dim binfo As New LibMWCapture.MWCAP_VIDEO_BUFFER_INFO
					lv = LibMWCapture.MWGetVideoBufferInfo(m_Handle, binfo)
					If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
						Dim finfo As New LibMWCapture.MWCAP_VIDEO_FRAME_INFO
						' Only the newest full frame is taken, so older buffered frames are
						' skipped.
						lv = LibMWCapture.MWGetVideoFrameInfo(m_Handle, binfo.iNewestBufferedFullFrame, finfo)
						If lv = LibMWCapture.MWCAP_RETURN_SUCCESS AndAlso finfo.state = LibMWCapture.MWCAP_VIDEO_FRAME_STATE.MWCAP_VIDEO_FRAME_STATE_BUFFERED Then
							Dim bpx As BufferPair = Nothing
							SyncLock m_WriteQueue
								If m_WriteQueue.Count > 0 Then
									bpx = m_WriteQueue.Dequeue()
								End If
							End SyncLock
							' With no free pair, the frame is dropped.
							If bpx Is Nothing Then
								Exit Sub
							End If
							' The pixel code follows the pair's colour space, matching the stride
							' of 4 bytes per pixel for RGB32 and 2 for everything else.
							Dim cx As UInt32 = LibMWCapture.MWFOURCC_UYVY
							If bpx.Video.VideoFormat.ColorSpace = AVSDK.AVColorSpace.RGB32 Then
								cx = LibMWCapture.MWFOURCC_BGRA
							End If
							lv = LibMWCapture.MWCaptureVideoFrameToVirtualAddressEx(m_Handle, binfo.iNewestBufferedFullFrame, bpx.Video.MemoryPtr, bpx.Video.MemorySize, CUInt(bpx.Video.VideoFormat.Stride), 0, Nothing, cx, bpx.Video.VideoFormat.Dimensions.Width, bpx.Video.VideoFormat.Dimensions.Height, 0, 0, Nothing, IntPtr.Zero, 0, 100, 0, 100, 0, LibMWCapture.MWCAP_VIDEO_DEINTERLACE_MODE.MWCAP_VIDEO_DEINTERLACE_WEAVE, LibMWCapture.MWCAP_VIDEO_ASPECT_RATIO_CONVERT_MODE.MWCAP_VIDEO_ASPECT_RATIO_IGNORE, IntPtr.Zero, IntPtr.Zero, 0, 0, LibMWCapture.MWCAP_VIDEO_COLOR_FORMAT.MWCAP_VIDEO_COLOR_FORMAT_UNKNOWN, LibMWCapture.MWCAP_VIDEO_QUANTIZATION_RANGE.MWCAP_VIDEO_QUANTIZATION_UNKNOWN, LibMWCapture.MWCAP_VIDEO_SATURATION_RANGE.MWCAP_VIDEO_SATURATION_UNKNOWN)
							If lv = LibMWCapture.MWCAP_RETURN_SUCCESS Then
								' The capture event signals that the copy has finished. Without it
								' within 200 ms the pair goes back to the free queue.
								If m_CaptureEvent.WaitOne(TIMEOUT_MS) Then
									bpx.Video.Timestamp = finfo.allFieldStartTimes1
									bpx.Video.ValidMemorySize = bpx.Video.MemorySize
									Dim aframe As New LibMWCapture.MWCAP_AUDIO_CAPTURE_FRAME
									Dim off As Integer = 0
									Dim first As Long = 0
									Dim cnt As Integer
									' Drains up to 128 audio frames per video frame, stopping at a
									' failed capture or when iFrame reaches cFrameCount - 1.
									For ix As Integer = 0 To 127
										lv = LibMWCapture.MWCaptureAudioFrame(m_Handle, aframe)
										If lv <> LibMWCapture.MWCAP_RETURN_SUCCESS Then Exit For
										' The first nonzero timestamp becomes the buffer's audio
										' timestamp.
										If first = 0 Then first = aframe.llTimestamp
										cnt = aframe.adwSamples.Length
										' Within each group of eight, input positions
										' 0,4,1,5,2,6,3,7 go to output positions 0 through 7,
										' interleaving the two halves.
										For audio As Integer = 0 To cnt - 1 Step 8
											m_TempAudio(audio) = aframe.adwSamples(audio)
											m_TempAudio(audio + 1) = aframe.adwSamples(audio + 4)
											m_TempAudio(audio + 2) = aframe.adwSamples(audio + 1)
											m_TempAudio(audio + 3) = aframe.adwSamples(audio + 5)
											m_TempAudio(audio + 4) = aframe.adwSamples(audio + 2)
											m_TempAudio(audio + 5) = aframe.adwSamples(audio + 6)
											m_TempAudio(audio + 6) = aframe.adwSamples(audio + 3)
											m_TempAudio(audio + 7) = aframe.adwSamples(audio + 7)
										Next
										Dim dest As IntPtr = New IntPtr(bpx.Audio.MemoryPtr.ToInt64 + off)
										Runtime.InteropServices.Marshal.Copy(m_TempAudio, 0, dest, cnt)
										' Counts in bytes, at 4 bytes per Integer sample.
										off += cnt * 4
										If aframe.iFrame >= aframe.cFrameCount - 1 Then Exit For
									Next
									If off > 0 Then
										bpx.Audio.Timestamp = first
										bpx.Audio.ValidMemorySize = off
										' At 4 bytes times 8 channels, 6144 bytes gives 192
										' samples per channel.
										bpx.Audio.Samples = off / (4 * 8)
									Else
										'empty frame
										bpx.Audio.Samples = 0
									End If
									SyncLock m_ReadQueue
										m_ReadQueue.Enqueue(bpx)
									End SyncLock
									m_ReadReady.Set()
								Else
									SyncLock m_WriteQueue
										m_WriteQueue.Enqueue(bpx)
									End SyncLock
								End If
							Else
								SyncLock m_WriteQueue
									m_WriteQueue.Enqueue(bpx)
								End SyncLock
							End If
						End If
					End If
				End If
			End If
		End If
	End Sub


	''' <summary>
	''' The pair the consumer currently holds. StartStream leaves it out of the free queue, and the
	''' next Receive frees it.
	''' </summary>
	Private m_Current As BufferPair

	Public Overrides Sub Receive(ByRef video As AVSDK.AVBuffer, ByRef audio As AVSDK.AVBuffer)
		If m_Current IsNot Nothing Then
			SyncLock m_WriteQueue
				m_WriteQueue.Enqueue(m_Current)
			End SyncLock
			m_Current = Nothing
		End If
		' Waits only once. After 200 ms with nothing queued, the method returns and leaves video
		' and audio as they were passed in.
		If m_ReadQueue.Count = 0 Then m_ReadReady.WaitOne(TIMEOUT_MS)
		SyncLock m_ReadQueue
			If m_ReadQueue.Count > 0 Then
				m_Current = m_ReadQueue.Dequeue
			End If
		End SyncLock
		If m_Current IsNot Nothing Then
			video = m_Current.Video
			' Audio is handed out only when the pair has samples.
			If m_Current.Audio.Samples > 0 Then audio = m_Current.Audio
		End If
	End Sub

	''' <summary>
	''' Sending is not supported, so both send methods are empty.
	''' </summary>
	Public Overrides Sub SendBegin(ByRef video As AVSDK.AVBuffer, ByRef audio As AVSDK.AVBuffer)
	End Sub

	Public Overrides Sub SendEnd()
	End Sub


	Public Sub New(ch As MagewellChannel, fmt As AVSDK.AVVideoFormat)
		MyBase.New(ch)
		m_Handle = ch.GetChannel.Channel
		'see if it's in use already
		SyncLock (m_Streams)
			For Each str As MagewellStream In m_Streams
				If str.Channel.Name = Channel.Name Then
					Throw New MagewellException("This camera input is already in use")
				End If
			Next
			' The check and the add share one lock, so two streams cannot claim the same channel
			' name at once.
			m_Streams.Add(Me)
		End SyncLock

		For ix As Integer = 0 To m_Buffer.Length - 1
			Dim vb As New AVSDK.AVBuffer
			vb.VideoFormat = fmt
			' A 1920-pixel-wide UYVY frame has a stride of 3840, so 1080 lines need 4,147,200
			' bytes, aligned to 4096 and pinned for the driver.
			vb.MemorySize = vb.VideoFormat.Stride * vb.VideoFormat.Dimensions.Height
			Dim memv As New AlignedMemory(vb.MemorySize, BUFFER_ALIGNMENT)
			vb.MemoryPtr = memv.Pointer
			vb.ValidMemorySize = vb.MemorySize
			LibMWCapture.MWPinVideoBuffer(m_Handle, vb.MemoryPtr, vb.MemorySize)

			Dim ab As New AVSDK.AVBuffer
			ab.AudioFormat = ch.GetAudioFormat
			' 6,144,000 bytes of unmanaged memory per pair hold the interleaved audio.
			ab.MemorySize = 6 * 1024 * 1000
			ab.MemoryPtr = Runtime.InteropServices.Marshal.AllocHGlobal(ab.MemorySize)

			m_Buffer(ix) = New BufferPair
			m_Buffer(ix).Video = vb
			m_Buffer(ix).Audio = ab
			m_Buffer(ix).Memory = memv
		Next

		' Created last; StartStream and ReceiveInternal wait on it.
		m_NotifyEvent = New EventWaitHandle(False, EventResetMode.AutoReset)

	End Sub

	''' <summary>
	''' Stops capture first, so the thread and driver are done with the buffers before they are
	''' unpinned and freed.
	''' </summary>
	Protected Overrides Sub DisposeInternal()
		StopStream()
		SyncLock (m_Streams)
			If m_Streams.Contains(Me) Then
				m_Streams.Remove(Me)
			End If
		End SyncLock
		If m_NotifyEvent IsNot Nothing Then
			m_NotifyEvent.Close()
			m_NotifyEvent = Nothing
		End If
		If m_Buffer IsNot Nothing Then
			For ix As Integer = 0 To m_Buffer.Length - 1
				If m_Buffer(ix) IsNot Nothing Then
					Dim ab As AVSDK.AVBuffer = m_Buffer(ix).Video
					If ab IsNot Nothing Then
						LibMWCapture.MWUnpinVideoBuffer(m_Handle, ab.MemoryPtr)
						If m_Buffer(ix).Memory IsNot Nothing Then
							m_Buffer(ix).Memory.Dispose()
							m_Buffer(ix).Memory = Nothing
						End If
					End If
					Dim ac As AVSDK.AVBuffer = m_Buffer(ix).Audio
					If ac IsNot Nothing Then
						Runtime.InteropServices.Marshal.FreeHGlobal(ac.MemoryPtr)
					End If
					m_Buffer(ix) = Nothing
				End If
			Next
			m_Buffer = Nothing
		End If
		' The queues are cleared only after StopStream has joined the receive thread.
		m_ReadQueue = Nothing
		m_WriteQueue = Nothing
		If (m_ReadReady IsNot Nothing) Then
			m_ReadReady.Close()
			m_ReadReady = Nothing
		End If
		MyBase.DisposeInternal()
	End Sub
End Class
