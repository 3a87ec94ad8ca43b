' Owns one unmanaged frame surface for the encoder: the first constructor allocates a YUY2 pixel
' block and a marshalled mfxFrameSurface1 that points at it, while the second wraps an existing
' native structure. Pointer hands the native structure to encode calls, Locked rereads it to see
' whether the native side still holds the frame, and Close frees the unmanaged memory.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Partial Class JPEGSurface
	''' <summary>
	''' Native copy of the surface structure passed to the encoder; Close frees it with FreeHGlobal.
	''' </summary>
	Private m_UnmanagedStruct As IntPtr ' pMFXSurface
	Private m_Size As Size
	Private m_Format As Integer

	Private m_Data As IntPtr '6.20.2010 Required to add Data to Class Surface. Windows will be a IntPtr
	Private m_Pitch As Integer
	Private m_Timestamp As UInt64
	Private m_SourceRectangle As Rectangle
	Private m_DestinationRectangle As Rectangle


	'Private Unmanaged stuff to dispose of Allocated Memory 
	Public Sub Close()

		' Zeroing each pointer after freeing makes a second Close do nothing.
		If m_Data <> IntPtr.Zero Then
			Marshal.FreeHGlobal(m_Data)
			m_Data = IntPtr.Zero
		End If

		If m_UnmanagedStruct <> IntPtr.Zero Then
			Marshal.FreeHGlobal(m_UnmanagedStruct)
			m_UnmanagedStruct = IntPtr.Zero
		End If
	End Sub
	''' <summary>
	''' Rereads the native structure on every call because the encoder changes its lock count
	''' asynchronously; true while that count is above zero.
	''' </summary>
	Public ReadOnly Property Locked() As Boolean
		Get
			'Check to see if Hardware is using the Memory to Write Data to it.
			Dim m = DirectCast(Marshal.PtrToStructure(Me.m_UnmanagedStruct, GetType(IntelMediaUnmanaged.mfxFrameSurface1)), IntelMediaUnmanaged.mfxFrameSurface1)
			If (m.data.Locked > 0) Then Return True

			Return False
		End Get
	End Property

	Public Sub New(ByVal info As IntelMediaUnmanaged.mfxFrameInfo)
		' Unmanaged PTRs generated Here to reserve Memory
		Dim m As IntelMediaUnmanaged.mfxFrameSurface1
		m.info = info
		' Two bytes per pixel, so the pitch is the width times 2 and the pixel block is width x
		' height x 2 bytes, e.g. 640x480 gives 614,400.
		m.data.Pitch = info.Width * 2

		Dim bpp As Integer = 16
		Dim frameSize As New Size(info.Width, info.Height)
		Dim length As Integer = CInt(frameSize.Width * frameSize.Height * (bpp / 8))
		m.data.Y = Marshal.AllocHGlobal(length)
		Me._Update(m)

		' The structure is copied to unmanaged memory only after data.Y is set, so the native copy
		' carries the pixel pointer; later changes to m do not reach it.
		m_UnmanagedStruct = Marshal.AllocHGlobal(Marshal.SizeOf(m))
		Marshal.StructureToPtr(m, m_UnmanagedStruct, False)
	End Sub

	''' <summary>
	''' Wraps the given structure without copying it; because Close frees it with FreeHGlobal, it
	''' must be memory allocated that way.
	''' </summary>
	Public Sub New(ByVal unmanagedStruct As IntPtr)
		Dim m As IntelMediaUnmanaged.mfxFrameSurface1 = DirectCast(Marshal.PtrToStructure(unmanagedStruct, GetType(IntelMediaUnmanaged.mfxFrameSurface1)), IntelMediaUnmanaged.mfxFrameSurface1)
		Me._Update(m)

		m_UnmanagedStruct = unmanagedStruct
	End Sub
	Public ReadOnly Property Timestamp() As UInt64
		Get
			Return m_Timestamp
		End Get
	End Property

	Public ReadOnly Property Data() As IntPtr
		Get
			Return m_Data
		End Get
	End Property

	Public ReadOnly Property SourceRectangle() As Rectangle
		Get
			Return m_SourceRectangle
		End Get
	End Property

	Public ReadOnly Property DestinationRectangle() As Rectangle
		Get
			Return m_DestinationRectangle
		End Get
	End Property

	Public ReadOnly Property Size() As Size
		Get
			Return m_Size
		End Get
	End Property

	Public ReadOnly Property Pointer() As IntPtr
		Get
			Return m_UnmanagedStruct
		End Get
	End Property

	Public ReadOnly Property Format() As Integer
		Get
			Return m_Format
		End Get
	End Property

	Public ReadOnly Property Pitch() As Integer
		Get
			Return m_Pitch
		End Get
	End Property
End Class
