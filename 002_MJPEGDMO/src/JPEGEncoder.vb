' Wraps a hardware JPEG encode session that turns YUY2 frames into JPEG output through a fixed
' pool of three surface/buffer pairs. A caller takes a free pair with GetBuffer, fills its
' surface, submits it with Encode, then collects finished pairs in submission order with Read
' (polling) or WaitForComplete (blocking), and hands each back with ReturnBuffer. Pairs move
' between a free queue and a pending queue, and the error paths in Encode and WaitForComplete put
' the pair back on the free queue. Encoders in one process share sessions: the first one's session
' becomes the parent and later ones join it, with the shared bookkeeping guarded by one lock so
' the parent is closed only after its children are gone.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Text
Class JPEGEncoder
	Implements IDisposable
	'Declare Structure for Enum Structure for Migrating from C++ Header file to C# Encoder
	Public Const MFX_PROFILE_JPEG_BASELINE As UInt16 = 1

	Public Const MFX_CHROMAFORMAT_MONOCHROME As UInt16 = 0
	Public Const MFX_CHROMAFORMAT_YUV420 As UInt16 = 1
	Public Const MFX_CHROMAFORMAT_YUV422 As UInt16 = 2
	Public Const MFX_CHROMAFORMAT_YUV444 As UInt16 = 3

	''' <summary>
	''' These alias the values above: YUV400 equals monochrome and YUV422H equals YUV422, so the
	''' constructor's YUV422H setting is the plain 4:2:2 value 2.
	''' </summary>
	Public Const MFX_CHROMAFORMAT_YUV400 As UInt16 = 0
	Public Const MFX_CHROMAFORMAT_YUV411 As UInt16 = 4
	Public Const MFX_CHROMAFORMAT_YUV422H As UInt16 = 2
	Public Const MFX_CHROMAFORMAT_YUV422V As UInt16 = 5

	'       MPEG-2 Profiles
	Public Const MFX_PROFILE_MPEG2_SIMPLE As UInt16 = 80
	Public Const MFX_PROFILE_MPEG2_MAIN As UInt16 = 64
	Public Const MFX_PROFILE_MPEG2_HIGH As UInt16 = 16

	Public Const MFX_LEVEL_MPEG2_LOW As UInt16 = 10
	Public Const MFX_LEVEL_MPEG2_MAIN As UInt16 = 8
	Public Const MFX_LEVEL_MPEG2_HIGH As UInt16 = 4
	Public Const MFX_LEVEL_MPEG2_HIGH1440 As UInt16 = 6

	''' <summary>
	''' Either the shared parent session or a child joined to it; reset to zero once released.
	''' </summary>
	Private m_Session As IntPtr
	Private m_FrameSize As Size
	Private m_BPP As Integer
	Private m_SurfaceSize As Integer
	Private m_Format As Integer
	''' <summary>
	''' An upper bound of 2 gives three pairs, the whole pool; at any time a pair sits in the free
	''' queue, in the pending queue, or with the caller.
	''' </summary>
	Private m_Buffers(2) As JPEGBufferPair
	Private m_BufferQueue As New Queue(Of JPEGBufferPair)
	Private m_PendingQueue As New Queue(Of JPEGBufferPair)
	Private m_OutputLength As Integer = 0

	''' <summary>
	''' Guards the shared parent/child session fields across all instances.
	''' </summary>
	Private Shared m_SessionLock As New Object
	Private Shared m_ChildSessions As List(Of IntPtr) = New List(Of IntPtr)
	Private Shared m_ParentSession As IntPtr
	''' <summary>
	''' Set when the parent's owner is disposed while children still use the session, so the last
	''' child to leave closes it.
	''' </summary>
	Private Shared m_ParentDisposed As Boolean = False

#Region ":: Private Methods ::"
	''' <summary>
	''' Packs the first four ASCII bytes little-endian, with the first character in the low byte; a
	''' string shorter than four characters throws on indexing.
	''' </summary>
	Private Function _MakeFourCC(ByVal fourCC As String) As Integer
		Dim bytes() As Byte = System.Text.Encoding.ASCII.GetBytes(fourCC)
		Return CType(bytes(0), Int32) + (CType(bytes(1), Int32) << 8) + (CType(bytes(2), Int32) << 16) + (CType(bytes(3), Int32) << 24)
	End Function
	''' <summary>
	''' Undoes the constructor's session registration: a child closes its own session and, if the
	''' parent was already flagged disposed and this was the last child, closes the parent too; a
	''' parent with children still joined is only flagged.
	''' </summary>
	Private Sub _ReleaseSession()
		SyncLock (m_SessionLock)
			If m_ChildSessions.Contains(m_Session) Then
				IntelMediaUnmanaged.MFXClose(m_Session)
				m_ChildSessions.Remove(m_Session)
				If m_ParentDisposed And (m_ParentSession <> IntPtr.Zero) And (m_ChildSessions.Count = 0) Then
					IntelMediaUnmanaged.MFXVideoENCODE_Close(m_ParentSession)
					IntelMediaUnmanaged.MFXClose(m_ParentSession)
					m_ParentSession = IntPtr.Zero
					m_ParentDisposed = False
				End If
			ElseIf m_ParentSession = m_Session Then
				If m_ChildSessions.Count = 0 Then
					IntelMediaUnmanaged.MFXClose(m_Session)
					m_ParentSession = IntPtr.Zero
					m_ParentDisposed = False
				Else
					m_ParentDisposed = True
				End If
			End If
		End SyncLock
		m_Session = IntPtr.Zero
	End Sub
#End Region

#Region ":: Public Methods ::"
	Public Sub New(ByVal sz As Size, ByVal frameInterval As Integer, ByVal quality As Integer)
		Dim res As MFXERR
		Dim version As New IntelMediaUnmanaged.mfxVersion
		version.Major = 1
		version.Minor = 8

		' Requests API version 1.8 with automatic implementation choice; a failure throws before
		' any shared session state is touched.
		res = IntelMediaUnmanaged.MFXInit(IntelMediaUnmanaged.mfxIMPL.MFX_IMPL_AUTO, version, m_Session)
		If res <> MFXERR.MFX_ERR_NONE Then
			Throw New IntelMediaException(CType(res, MFXERR))
		End If

		SyncLock (m_SessionLock)

			' The first encoder's session becomes the parent; each later one joins it and is
			' recorded as a child so disposal can tell the two apart.
			If m_ParentSession <> IntPtr.Zero Then
				' we already have a parent session
				res = IntelMediaUnmanaged.MFXJoinSession(m_ParentSession, m_Session)
				m_ChildSessions.Add(m_Session)
			Else
				' no parent
				m_ParentSession = m_Session
			End If
		End SyncLock

		' get some info
		Dim mParam As New IntelMediaUnmanaged.mfxVideoParam
		Dim outputSize = sz
		m_FrameSize = outputSize
		' Output buffers get four bytes per pixel, e.g. 640x480 gives 1,228,800 bytes each.
		m_OutputLength = m_FrameSize.Width * m_FrameSize.Height * 4

		' configure
		mParam.mfx.CodecId = _MakeFourCC("JPEG")
		mParam.mfx.CodecProfile = MFX_PROFILE_JPEG_BASELINE
		mParam.mfx.RateControlMethod = MFX_RATE_CONTROL_TYPE.MFX_RATECONTROL_CBR
		' Packed 4:2:2 input, matching JPEGSurface's two-bytes-per-pixel layout.
		mParam.mfx.FrameInfo.FourCC = _MakeFourCC("YUY2")
		mParam.mfx.FrameInfo.ChromaFormat = MFX_CHROMAFORMAT_YUV422H
		mParam.mfx.FrameInfo.Width = outputSize.Width
		mParam.mfx.FrameInfo.Height = outputSize.Height

		Dim ntsc As Boolean = False

		' frameInterval is in 100-nanosecond units; the listed cases map common intervals to exact
		' rational rates, e.g. 333667 to 2997/100 and 400000 to 25/1.
		Select Case frameInterval
			Case 200000
				mParam.mfx.FrameInfo.FrameRateExtN = 50
				mParam.mfx.FrameInfo.FrameRateExtD = 1
			Case 400000
				mParam.mfx.FrameInfo.FrameRateExtN = 25
				mParam.mfx.FrameInfo.FrameRateExtD = 1
			Case 333333
				mParam.mfx.FrameInfo.FrameRateExtN = 30
				mParam.mfx.FrameInfo.FrameRateExtD = 1
				ntsc = True
			Case 333667
				mParam.mfx.FrameInfo.FrameRateExtN = 2997
				mParam.mfx.FrameInfo.FrameRateExtD = 100
				ntsc = True
			Case 166833
				mParam.mfx.FrameInfo.FrameRateExtN = 5994
				mParam.mfx.FrameInfo.FrameRateExtD = 100
			Case 166666
				mParam.mfx.FrameInfo.FrameRateExtN = 60
				mParam.mfx.FrameInfo.FrameRateExtD = 1

			Case Else
				' The rate is 10,000,000 / frameInterval kept to two decimals as a fraction over
				' 100, e.g. 500000 gives 20.0, so N = 2000 and D = 100.
				Dim f As Single = 1000000000 / 100 / frameInterval
				mParam.mfx.FrameInfo.FrameRateExtN = Math.Round(f, 2) * 100
				mParam.mfx.FrameInfo.FrameRateExtD = 100

		End Select

		If ntsc And outputSize.Height = 480 Then
			mParam.mfx.FrameInfo.PicStruct = CType(IntelMediaUnmanaged.mfxPicStruct.MFX_PICSTRUCT_FIELD_TFF, UInt16)
		Else
			mParam.mfx.FrameInfo.PicStruct = CType(IntelMediaUnmanaged.mfxPicStruct.MFX_PICSTRUCT_FIELD_BFF, UInt16)
		End If

		mParam.mfx.FrameInfo.PicStruct = CType(IntelMediaUnmanaged.mfxPicStruct.MFX_PICSTRUCT_FIELD_BFF, UInt16)
		mParam.mfx.FrameInfo.CropW = sz.Width
		mParam.mfx.FrameInfo.CropH = sz.Height

		' The largest bitrate target the 16-bit value can hold, 65535.
		mParam.mfx.TargetKBps = UInt16.MaxValue
		mParam.mfx.GopPicSize = quality
		mParam.mfx.GopRefDist = 0
		mParam.mfx.TargetUsage = 1 ' highest quality
		mParam.IOPattern = 2

		' On failure the session is closed and unregistered through _ReleaseSession before
		' throwing, so the shared parent/child state stays consistent.
		res = IntelMediaUnmanaged.MFXVideoENCODE_Init(m_Session, mParam)
		If res <> MFXERR.MFX_ERR_NONE Then
			_ReleaseSession()
			Throw New IntelMediaException(CType(res, MFXERR))
		End If

		' create 3 buffers
		For i As Integer = 0 To m_Buffers.Length - 1
			m_Buffers(i) = New JPEGBufferPair
			m_Buffers(i).Buffer = New IntelMediaBuffer(m_OutputLength)
			m_Buffers(i).Surface = New JPEGSurface(mParam.mfx.FrameInfo)
			m_BufferQueue.Enqueue(m_Buffers(i))
		Next
	End Sub
	''' <summary>
	''' Returns Nothing when all three pairs are pending or held by the caller; finished pairs must
	''' be collected and returned to free one.
	''' </summary>
	Public Function GetBuffer() As JPEGBufferPair
		If m_BufferQueue.Count > 0 Then
			Return m_BufferQueue.Dequeue
		End If

		Return Nothing
	End Function
	Public ReadOnly Property Pending() As Integer
		Get
			Return m_PendingQueue.Count
		End Get
	End Property
	Public Function GetOutputSize() As Size
		Return m_FrameSize
	End Function
	Public Function GetOutputLength() As Integer
		Return m_OutputLength
	End Function
	''' <summary>
	''' Submits the pair's surface for asynchronous encoding into its buffer. On any error the pair
	''' is put back in the free queue first, so after a False (device busy) return the caller should
	''' take a pair from GetBuffer again rather than resubmit the same one; other errors throw.
	''' </summary>
	Public Function Encode(ByVal buffer As JPEGBufferPair) As Boolean
		Dim res As MFXERR
		Dim sync As IntPtr = IntPtr.Zero
		res = IntelMediaUnmanaged.MFXVideoENCODE_EncodeFrameAsync(m_Session, Nothing, buffer.Surface.Pointer, buffer.Buffer.Pointer, sync)

		If res <> MFXERR.MFX_ERR_NONE Then
			Me.ReturnBuffer(buffer)

			If res = MFXERR.MFX_WRN_DEVICE_BUSY Then
				Return False
			End If

			Throw New IntelMediaException(res)
		End If
		' The sync handle is stored on the pair so Read and WaitForComplete can wait on this exact
		' frame.
		buffer.Sync = sync
		m_PendingQueue.Enqueue(buffer)

		Return True
	End Function
	''' <summary>
	''' Blocks on the oldest pending frame with a wait of 10000 passed to SyncOperation; on error
	''' the pair is recycled before throwing, and with nothing pending it returns Nothing.
	''' </summary>
	Public Function WaitForComplete() As JPEGBufferPair
		If m_PendingQueue.Count > 0 Then
			Dim result As JPEGBufferPair = m_PendingQueue.Dequeue

			Dim res As Int32 = IntelMediaUnmanaged.MFXVideoCORE_SyncOperation(m_Session, result.Sync, 10000)

			If res <> MFXERR.MFX_ERR_NONE Then
				Me.ReturnBuffer(result)

				Throw New IntelMediaException(CType(res, MFXERR))
			End If
			'Buffer -Update From Unmanaged
			result.Buffer.UpdateFromUnmanaged()

			Return result
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Each pair obtained from Read or WaitForComplete should come back here once its output is
	''' consumed, or the pool of three runs dry.
	''' </summary>
	Public Sub ReturnBuffer(ByVal b As JPEGBufferPair)
		m_BufferQueue.Enqueue(b)
	End Sub

	''' <summary>
	''' Non-blocking counterpart of WaitForComplete: it peeks at the oldest pending frame and waits
	''' only 5 on it, so frames come back in submission order even if a later one finished first.
	''' </summary>
	Public Function Read() As JPEGBufferPair
		If m_PendingQueue.Count > 0 Then
			Dim result As JPEGBufferPair = m_PendingQueue.Peek

			Dim res As Int32 = IntelMediaUnmanaged.MFXVideoCORE_SyncOperation(m_Session, result.Sync, 5)

			' Status 0 means done, and only then is the pair dequeued; status 1 leaves it queued
			' and falls through to return Nothing; any other status throws with the pair still
			' pending.
			If res = 0 Then
				'Buffer.Dequeue
				result = m_PendingQueue.Dequeue

				'Buffer-UpdateFromUnmanaged
				result.Buffer.UpdateFromUnmanaged()

				Return result
			ElseIf res <> 1 Then
				Throw New IntelMediaException(CType(res, MFXERR))
			End If
		End If
		Return Nothing
	End Function
#End Region

#Region ":: IDisposable Members ::"
	' To detect redundant calls
	Private disposedValue As Boolean

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Protected Overridable Sub Dispose(ByVal disposing As Boolean)
		' Closes the session under the same parent/child rules as _ReleaseSession, but closes the
		' encoder first; it then frees the buffer and surface of every pair in m_Buffers,
		' including pairs a caller still holds.
		If Not Me.disposedValue Then

			Dim res As MFXERR = MFXERR.MFX_ERR_NONE

			' free the session
			If Not (m_Session = IntPtr.Zero) Then
				SyncLock (m_SessionLock)

					If m_ChildSessions.Contains(m_Session) Then
						res = IntelMediaUnmanaged.MFXVideoENCODE_Close(m_Session)
						res = IntelMediaUnmanaged.MFXClose(m_Session)
						m_ChildSessions.Remove(m_Session)
						m_Session = IntPtr.Zero

						' The last child out closes a parent whose owner was disposed earlier.
						If m_ParentDisposed And (m_ParentSession <> IntPtr.Zero) And (m_ChildSessions.Count = 0) Then
							res = IntelMediaUnmanaged.MFXVideoENCODE_Close(m_ParentSession)
							res = IntelMediaUnmanaged.MFXClose(m_ParentSession)
							m_ParentSession = IntPtr.Zero
							m_ParentDisposed = False
						End If
					ElseIf m_ParentSession = m_Session Then
						If m_ChildSessions.Count = 0 Then
							res = IntelMediaUnmanaged.MFXVideoENCODE_Close(m_ParentSession)
							res = IntelMediaUnmanaged.MFXClose(m_ParentSession)
							m_ParentSession = IntPtr.Zero
							m_ParentDisposed = False
						Else
							' Children are still joined, so closing the parent waits until the
							' last child is disposed.
							m_ParentDisposed = True
						End If
					End If
				End SyncLock
			End If


			' free all buffers
			If (Not (m_Buffers) Is Nothing) Then
				For Each b In m_Buffers
					If b.Buffer IsNot Nothing Then
						b.Buffer.Dispose()
						b.Buffer = Nothing
					End If
					If b.Surface IsNot Nothing Then
						b.Surface.Close()
						b.Surface = Nothing
					End If
				Next
				m_Buffers = Nothing
			End If
			If (Not (m_PendingQueue) Is Nothing) Then
				m_PendingQueue.Clear()
			End If
			If (Not (m_BufferQueue) Is Nothing) Then
				m_BufferQueue.Clear()
			End If
		End If
		Me.disposedValue = True
	End Sub

	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub
#End Region


End Class
