' Media Foundation functions, attribute keys, media types, enums and structures the part uses (mfapi.h, mfidl.h, mftransform.h).
Imports System.Runtime.InteropServices
Imports System.Security

Namespace MediaFoundation

''' <summary>
''' Each function returns the Media Foundation HRESULT as an Integer, zero or positive on success,
''' so callers check the value instead of catching exceptions. ExactSpelling makes the runtime bind
''' to the export by exactly the declared name.
''' </summary>
<SuppressUnmanagedCodeSecurity>
Public Class MFExtern
    ''' <summary>
    ''' Media Foundation must be started before the other functions here are used, and each
    ''' successful MFStartup needs a matching MFShutdown.
    ''' </summary>
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFStartup(Version As Integer, dwFlags As Integer) As Integer
    End Function
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFShutdown() As Integer
    End Function
    ''' <summary>
    ''' For these Out parameters the marshaller wraps the returned COM pointer in a runtime callable
    ''' wrapper, and the caller holds that reference.
    ''' </summary>
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFCreateMediaType(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppMFType As IMFMediaType) As Integer
    End Function
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFCreateSample(<Out, MarshalAs(UnmanagedType.Interface)> ByRef ppIMFSample As IMFSample) As Integer
    End Function
    ''' <summary>
    ''' The new buffer can hold cbMaxLength bytes and its current length starts at zero, so a writer
    ''' sets the length after filling it.
    ''' </summary>
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFCreateMemoryBuffer(cbMaxLength As Integer, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppBuffer As IMFMediaBuffer) As Integer
    End Function
    ''' <summary>
    ''' The URL goes as a UTF-16 string, and pAttributes may be Nothing.
    ''' </summary>
    <DllImport("mfreadwrite.dll", ExactSpelling:=True)>
    Public Shared Function MFCreateSourceReaderFromURL(<MarshalAs(UnmanagedType.LPWStr)> pwszURL As String, <MarshalAs(UnmanagedType.Interface)> pAttributes As IMFAttributes, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppSourceReader As IMFSourceReader) As Integer
    End Function
    ''' <summary>
    ''' The input and output filters are classes, so they pass as pointers and Nothing means no
    ''' filter. pppMFTActivate receives a CoTaskMem array of pnumMFTActivate IMFActivate pointers;
    ''' the caller releases each pointer and frees the array.
    ''' </summary>
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFTEnumEx(guidCategory As Guid, Flags As MFT_EnumFlag, pInputType As MFT_REGISTER_TYPE_INFO, pOutputType As MFT_REGISTER_TYPE_INFO, <Out> ByRef pppMFTActivate As IntPtr, <Out> ByRef pnumMFTActivate As Integer) As Integer
    End Function
    ''' <summary>
    ''' Times are in 100-ns units: 25/1 gives 400000, and 400000 gives 25/1 back.
    ''' </summary>
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFAverageTimePerFrameToFrameRate(unAverageTimePerFrame As Long, <Out> ByRef punNumerator As Integer, <Out> ByRef punDenominator As Integer) As Integer
    End Function
    <DllImport("mfplat.dll", ExactSpelling:=True)>
    Public Shared Function MFFrameRateToAverageTimePerFrame(unNumerator As Integer, unDenominator As Integer, <Out> ByRef punAverageTimePerFrame As Long) As Integer
    End Function
End Class

Public Class MFAttributesClsid
    Public Shared ReadOnly MF_MT_MAJOR_TYPE As New Guid("48eba18e-f8c9-4687-bf11-0a74c9f96a8f")
    Public Shared ReadOnly MF_MT_SUBTYPE As New Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5")
    ''' <summary>
    ''' Read as a UINT64 with the width in the high 32 bits and the height in the low 32 bits, so
    ''' 1920x1080 is (1920 &lt;&lt; 32) Or 1080.
    ''' </summary>
    Public Shared ReadOnly MF_MT_FRAME_SIZE As New Guid("1652c33d-d6b2-4012-b834-72030849a37d")
    ''' <summary>
    ''' Packed like the frame size, with the numerator high and the denominator low, so 30000/1001
    ''' is (30000 &lt;&lt; 32) Or 1001.
    ''' </summary>
    Public Shared ReadOnly MF_MT_FRAME_RATE As New Guid("c459a2e8-3d2c-4e44-b132-fee5156c7bb0")
    Public Shared ReadOnly MF_MT_PIXEL_ASPECT_RATIO As New Guid("c6376a1e-8d0a-4027-be45-6d9a0ad39bb6")
    Public Shared ReadOnly MF_MT_DEFAULT_STRIDE As New Guid("644b4e48-1e02-4516-b0eb-c01ca9d49ac6")
    ''' <summary>
    ''' The geometric and minimum display apertures are blobs that each hold one MFVideoArea.
    ''' </summary>
    Public Shared ReadOnly MF_MT_GEOMETRIC_APERTURE As New Guid("66758743-7e5f-400d-980a-aa8596c85696")
    Public Shared ReadOnly MF_MT_MINIMUM_DISPLAY_APERTURE As New Guid("d7388766-18fe-48c6-a177-ee894867c8c4")
    Public Shared ReadOnly MF_MT_MPEG_SEQUENCE_HEADER As New Guid("3c036de7-3ad0-4c9e-9216-ee6d6ac21cb3")
    Public Shared ReadOnly MF_MT_AVG_BITRATE As New Guid("20332624-fb0d-4d9e-bd0d-cbf6786c102e")
    Public Shared ReadOnly MF_MT_INTERLACE_MODE As New Guid("e2724bb8-e676-4806-b4b2-a8d6efb44ccd")
    Public Shared ReadOnly MF_MT_MPEG2_PROFILE As New Guid("ad76a80b-2d5c-4e0b-b375-64e520137036")
    Public Shared ReadOnly MF_MT_AUDIO_NUM_CHANNELS As New Guid("37e48bf5-645e-4c5b-89de-ada9e29b696a")
    Public Shared ReadOnly MF_MT_AUDIO_SAMPLES_PER_SECOND As New Guid("5faeeae7-0290-4c31-9e8a-c534f68d9dba")
    Public Shared ReadOnly MF_PD_DURATION As New Guid("6c990d33-bb8e-477a-8598-0d5d96fcd88a")
    Public Shared ReadOnly MF_SA_D3D_AWARE As New Guid("eaa35c29-775e-488e-9b61-b3283e49583b")
    Public Shared ReadOnly MF_TRANSFORM_ASYNC As New Guid("f81a699a-649a-497d-8c73-29f8fed6ad7a")
    Public Shared ReadOnly MF_TRANSFORM_ASYNC_UNLOCK As New Guid("e5666d6b-3422-4eb6-a421-da7db1f8e207")
    Public Shared ReadOnly MFT_FRIENDLY_NAME_Attribute As New Guid("314ffbae-5b41-4c95-9c19-4e7d586face3")
    ''' <summary>
    ''' Set to a nonzero UINT32 on samples that decoding can start from.
    ''' </summary>
    Public Shared ReadOnly MFSampleExtension_CleanPoint As New Guid("9cdf01d8-a0f0-43ba-b077-eaa06cbd728a")
End Class

Public Class MFMediaType
    Public Shared ReadOnly Video As New Guid("73646976-0000-0010-8000-00AA00389B71")
    Public Shared ReadOnly Audio As New Guid("73647561-0000-0010-8000-00AA00389B71")
    ''' <summary>
    ''' Subtypes built from text take the four ASCII characters as the GUID's first field, so "NV12"
    ''' becomes 3231564E-0000-0010-8000-00AA00389B71.
    ''' </summary>
    Public Shared ReadOnly NV12 As Guid = New FourCC("NV12").ToMediaSubtype
    Public Shared ReadOnly YUY2 As Guid = New FourCC("YUY2").ToMediaSubtype
    Public Shared ReadOnly UYVY As Guid = New FourCC("UYVY").ToMediaSubtype
    Public Shared ReadOnly H264 As Guid = New FourCC("H264").ToMediaSubtype
    Public Shared ReadOnly HEVC As Guid = New FourCC("HEVC").ToMediaSubtype
    Public Shared ReadOnly AV1 As Guid = New FourCC("AV01").ToMediaSubtype
    Public Shared ReadOnly VMX1 As Guid = New FourCC("VMX1").ToMediaSubtype
    ' D3DFMT_X8R8G8B8 (22) and D3DFMT_A8R8G8B8 (21); WAVE_FORMAT_PCM (1) and WAVE_FORMAT_IEEE_FLOAT (3).
    Public Shared ReadOnly RGB32 As Guid = New FourCC(22).ToMediaSubtype
    Public Shared ReadOnly ARGB32 As Guid = New FourCC(21).ToMediaSubtype
    Public Shared ReadOnly PCM As Guid = New FourCC(1).ToMediaSubtype
    Public Shared ReadOnly Float As Guid = New FourCC(3).ToMediaSubtype
End Class

Public Class MFServices
    ''' <summary>
    ''' Passed to IMFGetService.GetService to reach the Direct3D surface behind a media buffer.
    ''' </summary>
    Public Shared ReadOnly MR_BUFFER_SERVICE As New Guid("a562248c-9ac6-4ffc-9fba-3af8f8ad1a4d")
End Class

Public Class MFTransformCategory
    ''' <summary>
    ''' Category GUIDs are the first argument to MFTEnumEx.
    ''' </summary>
    Public Shared ReadOnly MFT_CATEGORY_VIDEO_DECODER As New Guid("d6c02d4b-6833-45b4-971a-05a4b04bab91")
    Public Shared ReadOnly MFT_CATEGORY_VIDEO_ENCODER As New Guid("f79eac7d-e545-4387-bdee-d647d7bde42a")
End Class

''' <summary>
''' A four-character code; as a media subtype it is the first field of the base GUID
''' XXXXXXXX-0000-0010-8000-00AA00389B71.
''' </summary>
Public Class FourCC
    ''' <summary>
    ''' Holds the code as one Integer, whether it came from four characters or from a numeric format
    ''' tag.
    ''' </summary>
    Private m_Value As Integer

    Public Sub New(fcc As String)
        ' Only the first four bytes are read, so a longer string loses its tail and a shorter one
        ' throws. Characters outside ASCII become '?', and the byte order follows BitConverter,
        ' which is little-endian on the usual Windows hosts.
        m_Value = BitConverter.ToInt32(Text.Encoding.ASCII.GetBytes(fcc), 0)
    End Sub

    Public Sub New(value As Integer)
        m_Value = value
    End Sub

    Public Function ToInt32() As Integer
        Return m_Value
    End Function

    Public Function ToMediaSubtype() As Guid
        ' The code fills only the first field, so FourCC(22) gives
        ' 00000016-0000-0010-8000-00AA00389B71.
        Return New Guid(m_Value, 0, &H10, &H80, 0, 0, &HAA, 0, &H38, &H9B, &H71)
    End Function
End Class

''' <summary>
''' PROPVARIANT laid out for values held inline (vt at 0, the value at 8).
''' </summary>
<StructLayout(LayoutKind.Explicit, Size:=24)>
Public Class PropVariant
    ''' <summary>
    ''' vt holds a VARTYPE code, matching the MFAttributeType values, and tells which kind of value
    ''' is stored.
    ''' </summary>
    <FieldOffset(0)> Public vt As Short
    ''' <summary>
    ''' 32-bit and 64-bit values share this slot, so a UINT32 is read from its low 32 bits; values
    ''' held behind pointers, such as strings and blobs, are not read through this class.
    ''' </summary>
    <FieldOffset(8)> Public longValue As Long
End Class

<StructLayout(LayoutKind.Sequential)>
Public Class MFT_REGISTER_TYPE_INFO
    Public guidMajorType As Guid
    Public guidSubType As Guid
End Class

<StructLayout(LayoutKind.Sequential)>
Public Structure MFTInputStreamInfo
    Public hnsMaxLatency As Long
    Public dwFlags As Integer
    Public cbSize As Integer
    Public cbMaxLookahead As Integer
    Public cbAlignment As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure MFTOutputStreamInfo
    Public dwFlags As Integer
    Public cbSize As Integer
    Public cbAlignment As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure MFTOutputDataBuffer
    Public dwStreamID As Integer
    Public pSample As IntPtr
    Public dwStatus As Integer
    Public pEvents As IntPtr
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure MFOffset
    Public fract As Short
    Public value As Short
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure MFSize
    Public cx As Integer
    Public cy As Integer
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure MFVideoArea
    Public OffsetX As MFOffset
    Public OffsetY As MFOffset
    Public Area As MFSize
End Structure

''' <summary>
''' The values are VARTYPE codes, the same ones that appear in PropVariant.vt.
''' </summary>
Public Enum MFAttributeType
    None = 0
    Uint32 = 19
    Uint64 = 21
    [Double] = 5
    Guid = 72
    [String] = 31
    Blob = 4113
    IUnknown = 13
End Enum

''' <summary>
''' Used with IMFAttributes.Compare; the members take the values 0 to 4 in order.
''' </summary>
Public Enum MFAttributesMatchType
    OurItems
    TheirItems
    AllItems
    InterSection
    Smaller
End Enum

<Flags>
Public Enum MFASync
    None = 0
    FastIOProcessingCallback = 1
    SignalCallback = 2
    BlockingCallback = 4
    ReplyCallback = 8
End Enum

Public Enum MFAsyncCallbackQueue
    Undefined = 0
    Standard = 1
    RT = 2
    IO = 3
    Timer = 4
    MultiThreaded = 5
    LongFunction = 7
End Enum

<Flags>
Public Enum MFTSetTypeFlags
    None = 0
    TestOnly = 1
End Enum

<Flags>
Public Enum MFTProcessOutputFlags
    None = 0
    DiscardWhenNoBuffer = 1
End Enum

<Flags>
Public Enum ProcessOutputStatus
    None = 0
    NewStreams = &H100
End Enum

Public Enum MFTMessageType
    CommandFlush = 0
    CommandDrain = 1
    SetD3DManager = 2
    ''' <summary>
    ''' The notification messages all carry &amp;H10000000, which sets them apart from the three
    ''' commands above.
    ''' </summary>
    NotifyBeginStreaming = &H10000000
    NotifyEndStreaming = &H10000001
    NotifyEndOfStream = &H10000002
    NotifyStartOfStream = &H10000003
End Enum

<Flags>
Public Enum MFTInputStatusFlags
    None = 0
    AcceptData = 1
End Enum

<Flags>
Public Enum MFTOutputStatusFlags
    None = 0
    SampleReady = 1
End Enum

<Flags>
Public Enum MFT_EnumFlag
    None = 0
    SyncMFT = 1
    AsyncMFT = 2
    Hardware = 4
    FieldOfUse = 8
    LocalMFT = &H10
    TranscodeOnly = &H20
    SortAndFilter = &H40
    All = &H3F
End Enum

<Flags>
Public Enum MFSourceReaderFlag
    None = 0
    [Error] = 1
    EndOfStream = 2
    NewStream = 4
    NativeMediaTypeChanged = &H10
    CurrentMediaTypeChanged = &H20
    StreamTick = &H100
End Enum

''' <summary>
''' Events that an asynchronous transform queues: NeedInput asks for one input sample, HaveOutput
''' means ProcessOutput has a sample ready, and DrainComplete ends a drain.
''' </summary>
Public Enum MediaEventType
    MEUnknown = 0
    METransformUnknown = 600
    METransformNeedInput = 601
    METransformHaveOutput = 602
    METransformDrainComplete = 603
    METransformMarker = 604
End Enum

End Namespace
