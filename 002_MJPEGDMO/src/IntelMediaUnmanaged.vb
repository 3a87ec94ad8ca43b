Imports System.Runtime.InteropServices

''' <summary>
''' Status codes of the Intel Media SDK (mfxdefs.h).
''' </summary>
Public Enum MFXERR As Integer
	''' <summary>
	''' Zero is success, negative values are errors and positive values are warnings, so a result
	''' can be tested by its sign.
	''' </summary>
	MFX_ERR_NONE = 0
	MFX_ERR_UNKNOWN = -1
	MFX_ERR_NULL_PTR = -2
	MFX_ERR_UNSUPPORTED = -3
	MFX_ERR_MEMORY_ALLOC = -4
	MFX_ERR_NOT_ENOUGH_BUFFER = -5
	MFX_ERR_INVALID_HANDLE = -6
	MFX_ERR_LOCK_MEMORY = -7
	MFX_ERR_NOT_INITIALIZED = -8
	MFX_ERR_NOT_FOUND = -9
	''' <summary>
	''' Negative like the other errors, though it only reports that the call needs more input before
	''' it can produce output.
	''' </summary>
	MFX_ERR_MORE_DATA = -10
	MFX_ERR_MORE_SURFACE = -11
	MFX_ERR_ABORTED = -12
	MFX_ERR_DEVICE_LOST = -13
	MFX_ERR_INCOMPATIBLE_VIDEO_PARAM = -14
	MFX_ERR_INVALID_VIDEO_PARAM = -15
	MFX_ERR_UNDEFINED_BEHAVIOR = -16
	MFX_ERR_DEVICE_FAILED = -17
	''' <summary>
	''' Warnings are positive: the call went ahead but reports a condition, so a check written as
	''' result &lt; 0 lets them through.
	''' </summary>
	MFX_WRN_IN_EXECUTION = 1
	MFX_WRN_DEVICE_BUSY = 2
	MFX_WRN_VIDEO_PARAM_CHANGED = 3
	MFX_WRN_PARTIAL_ACCELERATION = 4
	MFX_WRN_INCOMPATIBLE_VIDEO_PARAM = 5
	MFX_WRN_VALUE_NOT_CHANGED = 6
	MFX_WRN_OUT_OF_RANGE = 7
End Enum

''' <summary>
''' UInt16 so a member can be stored directly in mfxInfoMFX.RateControlMethod.
''' </summary>
Public Enum MFX_RATE_CONTROL_TYPE As UInt16
	MFX_RATECONTROL_CBR = 1
	MFX_RATECONTROL_VBR = 2
	MFX_RATECONTROL_CQP = 3
	MFX_RATECONTROL_AVBR = 4
End Enum

''' <summary>
''' The Intel Media SDK C API (mfxvideo.h, mfxstructures.h, API 1.8), as the JPEG encoder uses it.
''' </summary>
Class IntelMediaUnmanaged
	''' <summary>
	''' Every DllImport below resolves this one file name; if the process cannot load it, each call
	''' throws DllNotFoundException.
	''' </summary>
	Private Const MFX_DLL As String = "libmfxhw64.dll"

	Public Enum mfxIMPL As Integer
		MFX_IMPL_AUTO = 0
		MFX_IMPL_SOFTWARE = 1
		MFX_IMPL_HARDWARE = 2
		MFX_IMPL_AUTO_ANY = 3
	End Enum

	''' <summary>
	''' Values are single bits (1, 2, 4), matching the UInt16 PicStruct fields they are stored in.
	''' </summary>
	Public Enum mfxPicStruct As UInt16
		MFX_PICSTRUCT_UNKNOWN = 0
		MFX_PICSTRUCT_PROGRESSIVE = 1
		MFX_PICSTRUCT_FIELD_TFF = 2
		MFX_PICSTRUCT_FIELD_BFF = 4
	End Enum

	''' <summary>
	''' Sequential layout with Minor first mirrors the C struct, so the pair marshals as one 32-bit
	''' value with Major in the high half.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxVersion
		Public Minor As UInt16
		Public Major As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxFrameId
		Public TemporalId As UInt16
		Public PriorityId As UInt16
		Public DependencyId As UInt16
		Public QualityId As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxFrameInfo
		''' <summary>
		''' SizeConst fixes this block at 6 UInt32, 24 bytes, in native memory, so the fields after
		''' it land at the offsets the C struct uses; every ByValArray below works the same way.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public reserved() As UInt32
		Public FrameId As mfxFrameId
		Public FourCC As UInt32
		Public Width As UInt16
		Public Height As UInt16
		Public CropX As UInt16
		Public CropY As UInt16
		Public CropW As UInt16
		Public CropH As UInt16
		''' <summary>
		''' The frame rate is the ratio FrameRateExtN / FrameRateExtD, for example 30000 / 1001 for
		''' about 29.97 frames a second.
		''' </summary>
		Public FrameRateExtN As UInt32
		Public FrameRateExtD As UInt32
		Public reserved3 As UInt16
		Public AspectRatioW As UInt16
		Public AspectRatioH As UInt16
		Public PicStruct As UInt16
		Public ChromaFormat As UInt16
		Public reserved2 As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxFrameData
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=8)> Public reserved() As UInt32
		Public TimeStamp As UInt64
		Public FrameOrder As UInt32
		Public Locked As UInt16
		''' <summary>
		''' Bytes per row of the plane that Y points to; being UInt16, it cannot describe rows
		''' longer than 65535 bytes.
		''' </summary>
		Public Pitch As UInt16
		Public Y As IntPtr
		Public U As IntPtr
		Public V As IntPtr
		Public A As IntPtr
		Public MemId As IntPtr
		Public Corrupted As UInt16
		Public DataFlag As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxFrameSurface1
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public reserved() As UInt32
		Public Info As mfxFrameInfo
		Public Data As mfxFrameData
	End Structure

	''' <summary>
	''' The encoding options of the mfx union. For JPEG, GopPicSize is the Quality slot and
	''' TargetUsage the Interleaved slot.
	''' </summary>
	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxInfoMFX
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=7)> Public reserved() As UInt32
		Public reserved4 As UInt16
		Public BRCParamMultiplier As UInt16
		Public FrameInfo As mfxFrameInfo
		''' <summary>
		''' A FourCC code held as UInt32, the four characters packed into one 32-bit value.
		''' </summary>
		Public CodecId As UInt32
		Public CodecProfile As UInt16
		Public CodecLevel As UInt16
		Public NumThread As UInt16
		Public TargetUsage As UInt16
		Public GopPicSize As UInt16
		Public GopRefDist As UInt16
		Public GopOptFlag As UInt16
		Public IdrInterval As UInt16
		Public RateControlMethod As UInt16
		Public InitialDelayInKB As UInt16
		Public BufferSizeInKB As UInt16
		Public TargetKbps As UInt16
		Public MaxKbps As UInt16
		Public NumSlice As UInt16
		Public NumRefFrame As UInt16
		Public EncodedOrder As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxVideoParam
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=3)> Public reserved() As UInt32
		Public reserved3 As UInt16
		Public AsyncDepth As UInt16
		Public mfx As mfxInfoMFX
		Public [Protected] As UInt16
		Public IOPattern As UInt16
		''' <summary>
		''' A native pointer to an array of NumExtParam buffer pointers; IntPtr.Zero with
		''' NumExtParam 0 passes none.
		''' </summary>
		Public ExtParam As IntPtr
		Public NumExtParam As UInt16
		Public reserved2 As UInt16
	End Structure

	<StructLayout(LayoutKind.Sequential)>
	Public Structure mfxBitstream
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public reserved() As UInt32
		Public DecodeTimeStamp As Int64
		Public TimeStamp As UInt64
		Public Data As IntPtr
		''' <summary>
		''' Valid output starts at Data + DataOffset and runs DataLength bytes, all within the
		''' MaxLength bytes allocated at Data.
		''' </summary>
		Public DataOffset As UInt32
		Public DataLength As UInt32
		Public MaxLength As UInt32
		Public PicStruct As UInt16
		Public FrameType As UInt16
		Public DataFlag As UInt16
		Public reserved2 As UInt16
	End Structure

	''' <summary>
	''' On success session receives the handle that every other call here takes; ver is passed by
	''' reference, so the struct marshals as a pointer.
	''' </summary>
	<DllImport(MFX_DLL)>
	Public Shared Function MFXInit(ByVal impl As mfxIMPL, ByRef ver As mfxVersion, ByRef session As IntPtr) As MFXERR
	End Function

	''' <summary>
	''' Makes child a joined session of session; both are handles from MFXInit.
	''' </summary>
	<DllImport(MFX_DLL)>
	Public Shared Function MFXJoinSession(ByVal session As IntPtr, ByVal child As IntPtr) As MFXERR
	End Function

	<DllImport(MFX_DLL)>
	Public Shared Function MFXClose(ByVal session As IntPtr) As MFXERR
	End Function

	''' <summary>
	''' par is ByRef, so the marshaller builds a native copy, and every reserved array must hold
	''' exactly its SizeConst elements or the marshalling fails.
	''' </summary>
	<DllImport(MFX_DLL)>
	Public Shared Function MFXVideoENCODE_Init(ByVal session As IntPtr, ByRef par As mfxVideoParam) As MFXERR
	End Function

	''' <summary>
	''' ctrl, surface and bs are raw native pointers, so bs can be IntelMediaBuffer.Pointer; syncp
	''' receives the sync point that MFXVideoCORE_SyncOperation waits on before the bitstream can be
	''' read.
	''' </summary>
	<DllImport(MFX_DLL)>
	Public Shared Function MFXVideoENCODE_EncodeFrameAsync(ByVal session As IntPtr, ByVal ctrl As IntPtr, ByVal surface As IntPtr, ByVal bs As IntPtr, ByRef syncp As IntPtr) As MFXERR
	End Function

	<DllImport(MFX_DLL)>
	Public Shared Function MFXVideoENCODE_Close(ByVal session As IntPtr) As MFXERR
	End Function

	''' <summary>
	''' wait is a timeout in milliseconds; the call returns once the operation behind syncp finishes
	''' or the timeout ends.
	''' </summary>
	<DllImport(MFX_DLL)>
	Public Shared Function MFXVideoCORE_SyncOperation(ByVal session As IntPtr, ByVal syncp As IntPtr, ByVal wait As UInt32) As MFXERR
	End Function
End Class
