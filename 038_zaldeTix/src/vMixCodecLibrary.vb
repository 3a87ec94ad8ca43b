' Wraps a native codec library built on the FFmpeg libraries behind P/Invoke declarations and
' managed helpers. Callers create an instance handle, configure it through the SetOutputFormat,
' SetInputFormat, SetVideoCodec or SetAudioCodec entry points, move data with the packet and frame
' read, write, decode and encode calls, hand frames and packets back with FF_ReturnFrame or
' FF_ReturnPacket, and finally destroy the instance. The shared helpers translate between the
' library's pixel and sample formats and the application's VC enums, convert timestamps to
' 100-nanosecond ticks, and allocate and free frames in unmanaged memory. LoadLibraries loads the
' dependency libraries ahead of the wrapper library itself.
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' Holds only shared members: constants, the delegate, enum and structure types of the native
''' interface, and static wrappers.
''' </summary>
Public Class vMixCodecLibrary
    ''' <summary>
    ''' Every DllImport in the class resolves against this file name, and LoadLibraries loads it
    ''' after its dependencies.
    ''' </summary>
    Public Const DLL_PATH As String = "vMixCodecLibrary8.dll"
    Public Const MUX_TS As String = "mpegts"
    Public Const MUX_MP4 As String = "mp4"

    ''' <summary>
    ''' Values for the movflags parameter of FF_SetOutputFormat3 for fragmented MP4 output: the
    ''' first starts a new fragment at each keyframe, the low-latency one at every frame, and both
    ''' write an empty moov header up front.
    ''' </summary>
    Public Const MOV_FLAGS As String = "frag_keyframe+empty_moov+default_base_moof"
    Public Const MOV_FLAGS_LOW_LATENCY As String = "frag_every_frame+empty_moov+default_base_moof"
    Public Const CODEC_H264 As String = "h264"
    Public Const CODEC_HEVC As String = "hevc"
    Public Const CODEC_AAC As String = "aac"
    Public Const CODEC_LIBAOM_AV1 As String = "libaom-av1"

    Public Const CODEC_AV1 As String = "av1"

    ''' <summary>
    ''' Order matters for dependent modules: the utility and resampling libraries come before the
    ''' codec and format libraries, and the wrapper library comes last, so the modules it links
    ''' against are already in the process when it loads.
    ''' </summary>
    Public Shared Sub LoadLibraries()
        LibraryUtils.LoadLibrary("libfaac.dll")
        LibraryUtils.LoadLibrary("srt.dll")
        LibraryUtils.LoadLibrary("avutil-60.dll")
        LibraryUtils.LoadLibrary("swresample-6.dll")
        LibraryUtils.LoadLibrary("avcodec-62.dll")
        LibraryUtils.LoadLibrary("avformat-62.dll")
        LibraryUtils.LoadLibrary("swscale-9.dll")
        LibraryUtils.LoadLibrary(DLL_PATH)
    End Sub

    ''' <summary>
    ''' Output callback: SizeParamIndex 2 points at buf_size, so the marshaler builds a managed
    ''' array of exactly buf_size bytes. The SetOutputFormat calls take the callback as an IntPtr,
    ''' so a delegate has to be turned into a function pointer and kept reachable while native code
    ''' may call it, or the garbage collector can reclaim it.
    ''' </summary>
    Public Delegate Function write_packet(ByVal opaque As IntPtr, <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> ByVal buf As Byte(), ByVal buf_size As Integer) As Integer

    ''' <summary>
    ''' Input callback: unlike write_packet it receives a raw pointer to a native buffer of buf_size
    ''' bytes that the callback fills.
    ''' </summary>
    Public Delegate Function read_packet(ByVal opaque As IntPtr, ByVal buf As IntPtr, ByVal buf_size As Integer) As Integer

    ''' <summary>
    ''' Seek callback passed with read_packet to FF_SetInputFormat; wh carries one of the Whence
    ''' values below.
    ''' </summary>
    Public Delegate Function seek(ByVal opaque As IntPtr, ByVal offset As Long, ByVal wh As Whence) As Long

    Public Enum Whence
        'Seek relative to beginning of file.
        [Set] = 0
        'Seek relative to current position.
        Cur = 1
        'Seek relative to the end of the file.
        [End] = 2
        'Used for size discovery. See avio_seek.
        Size = 65536
    End Enum

    ''' <summary>
    ''' Managed mirror of the native frame layout, passed by reference, so the field order and the
    ''' fixed-length arrays have to match the native structure. Data and Stride hold up to eight
    ''' plane pointers and line sizes; for audio, Data(i) is the plane of channel i.
    ''' </summary>
    Public Structure FFFrame
        Public Const ARRAY_LENGTH As Integer = 8
        Public StreamIndex As UInt32
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ARRAY_LENGTH)> Public Data As IntPtr()
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=ARRAY_LENGTH)> Public Stride As Integer()
        Public Flags As Integer
        Public PTS As Long
        Public DTS As Long
        Public Duration As Long
        Public Width As Integer
        Public Height As Integer
        Public Format As Integer
        Public AspectRatio As VCRational
        Public NumSamples As Integer
        Public Interlaced As Integer
        Public TopFieldFirst As Integer
        Public Channels As Integer
        Public SampleRate As Integer
        Public SampleFormat As FFSampleFormat
        'NativePtr is used for cleanup, so don't modify/release it in user code
        Public NativePtr As IntPtr

        ''' <summary>
        ''' A structure created without this constructor leaves Data and Stride as Nothing; callers
        ''' pass ARRAY_LENGTH so the arrays match the inline size declared for marshaling.
        ''' </summary>
        Public Sub New(ByVal arrayLength As Integer)
            ReDim Data(arrayLength - 1)
            ReDim Stride(arrayLength - 1)
        End Sub

    End Structure

    ''' <summary>
    ''' Selects which of the instance's streams a packet, frame or flush call applies to.
    ''' </summary>
    Public Enum FFStreamType
        Video = 0
        Audio = 1
    End Enum

    ''' <summary>
    ''' Filled by FF_OpenInput; FormatName points into native memory and is not a managed string.
    ''' </summary>
    Public Structure FFInputInfo
        Public FormatName As IntPtr
        Public Duration As Long
        Public StartTime As Long
        Public VideoStream As FFStreamInfo
        Public AudioStream As FFStreamInfo
    End Structure

    ''' <summary>
    ''' Filled by FF_ReadPacket or FF_ReadFormatPacket; Buffer and Length describe native memory
    ''' tied to NativePtr, which FF_ReturnPacket uses for cleanup.
    ''' </summary>
    Public Structure FFPacket
        Public StreamIndex As Integer
        Public Buffer As IntPtr
        Public Length As Integer
        Public Flags As Integer
        Public PTS As Long
        Public DTS As Long
        Public Duration As Long
        'NativePtr is used for cleanup, so don't modify/release it in user code
        Public NativePtr As IntPtr
    End Structure

    Public Structure FFStreamInfo
        Public Index As Integer
        ''' <summary>
        ''' The units of this stream's timestamps, as taken by ConvertTimestamp.
        ''' </summary>
        Public TimeBase As VCRational
        Public FrameRate As VCRational
        Public AspectRatio As VCRational
        Public Duration As Long
    End Structure

    <DllImport(DLL_PATH)>
    Public Shared Function FF_CreateInstance() As IntPtr
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Sub FF_DestroyInstance(ByVal instance As IntPtr)
    End Sub

    ''' <summary>
    ''' Output goes either to a file named by a null-terminated UTF-8 byte array or, when filename
    ''' is Nothing, through the write_packet callback with opaque and pkt_size; the two managed
    ''' overloads below pick one mode each.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetOutputFormat(ByVal instance As IntPtr,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal formatName As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal videoCodec As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal audioCodec As String,
                                       ByVal sampleRate As Integer,
                                       ByVal opaque As IntPtr, ByVal filename As Byte(),
                                       ByVal pkt_size As Integer,
                                       ByVal write_packet As IntPtr) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetCodecContext(ByVal ctx As IntPtr, ByVal thread_count As Integer) As Integer
    End Function

    Public Shared Function FF_SetOutputFormat(ByVal instance As IntPtr, ByVal formatName As String, ByVal videoCodec As String, ByVal audioCodec As String, ByVal sampleRate As Integer, ByVal opaque As IntPtr, ByVal pkt_size As Integer, ByVal write_packet As IntPtr) As Integer
        ' Callback mode: a Nothing filename selects output through write_packet.
        Return FF_SetOutputFormat(instance, formatName, videoCodec, audioCodec, sampleRate, opaque, Nothing, pkt_size, write_packet)
    End Function

    Public Shared Function FF_SetOutputFormat(ByVal instance As IntPtr, ByVal formatName As String, ByVal videoCodec As String, ByVal audioCodec As String, ByVal sampleRate As Integer, ByVal opaque As IntPtr, ByVal filename As String) As Integer
        ' Encoded as UTF-8 with a trailing zero so the native side gets a null-terminated path
        ' that keeps non-ANSI characters, which LPStr marshaling of the other string parameters
        ' would not.
        Dim fn As Byte() = Encoding.UTF8.GetBytes(filename + ChrW(0))
        ' File mode passes pkt_size 0 and no callback pointer.
        Return FF_SetOutputFormat(instance, formatName, videoCodec, audioCodec, sampleRate, opaque, fn, 0, IntPtr.Zero)
    End Function

    ''' <summary>
    ''' Same as FF_SetOutputFormat with an audio track count and a mux rate added.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetOutputFormat2(ByVal instance As IntPtr,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal formatName As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal videoCodec As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal audioCodec As String,
                                       ByVal audioTracks As Integer,
                                       ByVal sampleRate As Integer,
                                       ByVal opaque As IntPtr, ByVal filename As Byte(),
                                       ByVal muxrate As Integer,
                                       ByVal pkt_size As Integer,
                                       ByVal write_packet As IntPtr) As Integer
    End Function

    Public Shared Function FF_SetOutputFormat2(ByVal instance As IntPtr, ByVal formatName As String, ByVal videoCodec As String, ByVal audioCodec As String, ByVal audioTracks As Integer, ByVal sampleRate As Integer, ByVal opaque As IntPtr, ByVal muxrate As Integer, ByVal pkt_size As Integer, ByVal write_packet As IntPtr) As Integer
        Return FF_SetOutputFormat2(instance, formatName, videoCodec, audioCodec, audioTracks, sampleRate, opaque, Nothing, muxrate, pkt_size, write_packet)
    End Function

    Public Shared Function FF_SetOutputFormat2(ByVal instance As IntPtr, ByVal formatName As String, ByVal videoCodec As String, ByVal audioCodec As String, ByVal audioTracks As Integer, ByVal sampleRate As Integer, ByVal opaque As IntPtr, ByVal filename As String) As Integer
        Dim fn As Byte() = Encoding.UTF8.GetBytes(filename + ChrW(0))
        ' File mode passes 0 for both muxrate and pkt_size and no callback.
        Return FF_SetOutputFormat2(instance, formatName, videoCodec, audioCodec, audioTracks, sampleRate, opaque, fn, 0, 0, IntPtr.Zero)
    End Function

    ''' <summary>
    ''' Extends FF_SetOutputFormat2 with movflags, such as MOV_FLAGS, and codec extradata whose byte
    ''' count goes in extradata_size.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetOutputFormat3(ByVal instance As IntPtr,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal formatName As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal videoCodec As String,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal audioCodec As String,
                                       ByVal audioTracks As Integer,
                                       ByVal sampleRate As Integer,
                                       ByVal opaque As IntPtr, ByVal filename As Byte(),
                                       ByVal muxrate As Integer,
                                       <MarshalAs(UnmanagedType.LPStr)> ByVal movflags As String,
                                       ByVal extradata As Byte(),
                                       ByVal extradata_size As Integer,
                                       ByVal pkt_size As Integer,
                                       ByVal write_packet As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Writes an already encoded packet to the output stream at streamIndex; flags can carry
    ''' AV_PKT_FLAG_KEY. The two overloads differ only in taking a managed array or a native
    ''' pointer.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_WriteFormat(ByVal instance As IntPtr, ByVal streamIndex As Integer, ByVal buf As Byte(), ByVal bufLen As Integer, ByVal flags As Integer, ByVal pts As Long, ByVal dts As Long, ByVal duration As Long) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_WriteFormat(ByVal instance As IntPtr, ByVal streamIndex As Integer, ByVal buf As IntPtr, ByVal bufLen As Integer, ByVal flags As Integer, ByVal pts As Long, ByVal dts As Long, ByVal duration As Long) As Integer
    End Function

    ''' <summary>
    ''' Callback-based input: read_packet and seek are function pointers, with the same lifetime
    ''' concern as write_packet.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetInputFormat(ByVal instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal formatName As String, ByVal opaque As IntPtr, ByVal pkt_size As Integer, ByVal read_packet As IntPtr, ByVal seek As IntPtr) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_ReadFormatPacket(ByVal instance As IntPtr, ByRef p As FFPacket) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_GetStreamCount(ByVal instance As IntPtr) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_GetStreamInfo(ByVal instance As IntPtr, ByVal streamIndex As Integer, ByRef codecName As IntPtr, ByRef s As FFStreamInfo) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetDevice(ByVal instance As IntPtr, ByVal typ As Integer, ByVal devMan As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Submits bufLen bytes starting at offset to the stream of the given type; FFAudioDecoder
    ''' treats a zero result as success.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_WritePacket(ByVal instance As IntPtr, ByVal streamType As FFStreamType, ByVal buf As Byte(), ByVal offset As Integer, ByVal bufLen As Integer, ByVal pts As Long, ByVal dts As Long) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_WritePacket(ByVal instance As IntPtr, ByVal streamType As FFStreamType, ByVal buf As IntPtr, ByVal offset As Integer, ByVal bufLen As Integer, ByVal pts As Long, ByVal dts As Long) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_ReadPacket(ByVal instance As IntPtr, ByVal streamType As FFStreamType, ByRef packet As FFPacket) As Integer
    End Function

    ''' <summary>
    ''' Fills the frame by reference; each frame obtained here is handed back with FF_ReturnFrame,
    ''' which relies on its NativePtr.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_DecodeFrame(ByVal instance As IntPtr, ByVal streamType As FFStreamType, ByRef frame As FFFrame) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_EncodeFrame(ByVal instance As IntPtr, ByVal streamType As FFStreamType, ByRef frame As FFFrame) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_ReturnFrame(ByVal instance As IntPtr, ByRef frame As FFFrame) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_ReturnPacket(ByVal instance As IntPtr, ByRef packet As FFPacket) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetVideoCodec(ByVal instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal codecName As String, ByVal pix_fmt As Integer, ByVal width As Integer, ByVal height As Integer, ByVal bitRate As Integer, ByVal profile As Integer, ByVal timebaseN As Integer, ByVal timebaseD As Integer, ByVal decode As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_GetErrorString(ByVal buffer As StringBuilder, ByVal bufferLength As Integer, ByVal errCode As Integer) As Integer
    End Function

    ''' <summary>
    ''' The capacity passed to the native call matches the StringBuilder's 1024 characters; the
    ''' native result code is not checked.
    ''' </summary>
    Public Shared Function GetErrorString(ByVal errCode As Integer) As String
        Dim sb As New StringBuilder(1024)
        FF_GetErrorString(sb, 1024, errCode)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' fixedSamplesPerChannel is passed by reference, so the native side can report a value back
    ''' through it.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetAudioCodec(ByVal instance As IntPtr, <MarshalAs(UnmanagedType.LPStr)> ByVal codecName As String, ByVal sampleFormat As Integer, ByVal sampleRate As Integer, ByVal channels As Integer, ByVal bitRate As Integer, ByRef fixedSamplesPerChannel As Integer, ByVal decode As Integer) As Integer
    End Function

    ''' <summary>
    ''' Kept private so callers go through the string overload, which builds the null-terminated
    ''' UTF-8 name.
    ''' </summary>
    <DllImport(DLL_PATH, EntryPoint:="FF_OpenInput")>
    Private Shared Function FF_OpenInput(ByVal instance As IntPtr, ByVal filename As Byte(), ByRef info As FFInputInfo) As Integer
    End Function

    Public Shared Function FF_OpenInput(ByVal instance As IntPtr, ByVal filename As String, ByRef info As FFInputInfo) As Integer
        Dim fn As Byte() = Encoding.UTF8.GetBytes(filename + ChrW(0))
        Return FF_OpenInput(instance, fn, info)
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_SeekInput(ByVal instance As IntPtr, ByVal streamIndex As Integer, ByVal timestamp As Long, ByVal flags As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_FlushCodec(ByVal instance As IntPtr, ByVal streamType As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_SetScaler(ByVal instance As IntPtr, ByVal srcW As Integer, ByVal srcH As Integer, ByVal srcFormat As Integer, ByVal dstW As Integer, ByVal dstH As Integer, ByVal dstFormat As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_Scale(ByVal instance As IntPtr, ByVal srcSlice As IntPtr(), ByVal srcStride As Integer(), ByVal srcSliceY As Integer, ByVal srcSliceH As Integer, ByVal dst As IntPtr(), ByVal dstStride As Integer()) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_GetPixelFormatByName(<MarshalAs(UnmanagedType.LPStr)> ByVal name As String) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function FF_GetNameByPixelFormat(ByVal pix_fmt As Integer, ByRef name As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Reads the name from native memory as an ANSI string without freeing it, and returns
    ''' "unknown" when no pointer comes back.
    ''' </summary>
    Public Shared Function GetNameByPixelFormat(ByVal pix_fmt As Integer) As String
        Dim fmtStr As String
        Dim fmtName As IntPtr = IntPtr.Zero
        FF_GetNameByPixelFormat(pix_fmt, fmtName)
        If fmtName <> IntPtr.Zero Then
            fmtStr = Marshal.PtrToStringAnsi(fmtName)
        Else
            fmtStr = "unknown"
        End If
        Return fmtStr
    End Function

    ''' <summary>
    ''' Scales a stream timestamp to 100-nanosecond ticks: src 90000 with time base 1/90000 gives
    ''' 90000 * 10000000 * 1 / 90000 = 10000000 ticks, one second. The arithmetic is in Double, so
    ''' very large values lose precision before CLng.
    ''' </summary>
    Public Shared Function ConvertTimestamp(ByVal src As Long, ByVal tb As VCRational) As Long
        Return CLng(src * 10000000.0 * tb.num / tb.den)
    End Function

    Public Shared Function ConvertFromFFTimestamp(ByVal src As Long) As Long
        ' Microseconds to ticks: TicksPerMillisecond \ 1000 is 10, so 1000000 µs becomes 10000000
        ' ticks.
        Return (src * (TimeSpan.TicksPerMillisecond \ 1000))
    End Function

    Public Shared Function ConvertToFFTimestamp(ByVal src As Long) As Long
        ' Ticks to microseconds by dividing by 10.0; CLng rounds half to even, so 25 ticks gives 2
        ' and 35 gives 4.
        Return CLng(src / (TimeSpan.TicksPerMillisecond / 1000))
    End Function

    ''' <summary>
    ''' Looks the native format up by name; any other VCVideoFormat throws VCException.
    ''' </summary>
    Public Shared Function GetFFPixelFormat(ByVal fmt As VCVideoFormat) As Integer
        Select Case fmt
            Case VCVideoFormat.NV12
                Return FF_GetPixelFormatByName("nv12")
            Case VCVideoFormat.UYVY
                Return FF_GetPixelFormatByName("uyvy422")
            Case VCVideoFormat.YUY2
                Return FF_GetPixelFormatByName("yuyv422")
            Case VCVideoFormat.YUV422P10
                Return FF_GetPixelFormatByName("yuv422p10le")
            Case VCVideoFormat.D3D9Surface
                Return FF_GetPixelFormatByName("dxva2_vld")
            Case Else
                Throw New VCException("Not supported")
        End Select
    End Function

    Public Shared Function GetVCVideoFormat(ByVal fmt As Integer) As VCVideoFormat
        ' Reverse of GetFFPixelFormat by name, so the five formats round-trip; any other name,
        ' including "unknown", maps to VCVideoFormat.Unknown.
        Select Case GetNameByPixelFormat(fmt)
            Case "nv12" : Return VCVideoFormat.NV12
            Case "uyvy422" : Return VCVideoFormat.UYVY
            Case "yuyv422" : Return VCVideoFormat.YUY2
            Case "yuv422p10le" : Return VCVideoFormat.YUV422P10
            Case "dxva2_vld" : Return VCVideoFormat.D3D9Surface
            Case Else : Return VCVideoFormat.Unknown
        End Select
    End Function

    ''' <summary>
    ''' Planar P variants map to their own VC values rather than to the interleaved ones; anything
    ''' else becomes Unknown.
    ''' </summary>
    Public Shared Function GetVCAudioFormat(ByVal fmt As FFSampleFormat) As VCAudioFormat
        Select Case fmt
            Case FFSampleFormat.F32
                Return VCAudioFormat.Float32
            Case FFSampleFormat.F32P
                Return VCAudioFormat.Float32P
            Case FFSampleFormat.S16
                Return VCAudioFormat.PCM16
            Case FFSampleFormat.S16P
                Return VCAudioFormat.PCM16P
            Case FFSampleFormat.S32
                Return VCAudioFormat.PCM32
            Case FFSampleFormat.S32P
                Return VCAudioFormat.PCM32P
            Case Else
                Return VCAudioFormat.Unknown
        End Select
    End Function

    Public Shared Function FFPixelFormatRequiresConversion(ByVal fmt As Integer) As Boolean
        ' True exactly when GetVCVideoFormat finds no VC equivalent for the native format.
        If GetVCVideoFormat(fmt) = VCVideoFormat.Unknown Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Builds a frame backed by unmanaged memory for UYVY or YUV422P10. GetFFPixelFormat runs
    ''' first, so NV12, YUY2 and D3D9Surface get a format number but then throw in the Select below
    ''' before anything is allocated.
    ''' </summary>
    Public Shared Function CreateFFMemoryFrame(ByVal sz As VCSize, ByVal vc As VCVideoFormat) As FFFrame
        Dim f As New FFFrame(FFFrame.ARRAY_LENGTH)
        f.AspectRatio = New VCRational(1, 1)
        f.Format = GetFFPixelFormat(vc)
        f.Width = sz.Width
        f.Height = sz.Height
        Select Case vc
            Case VCVideoFormat.UYVY
                ' Packed UYVY takes 2 bytes per pixel: 1920x1080 allocates 4147200 bytes with a
                ' stride of 3840.
                f.Data(0) = Marshal.AllocHGlobal(sz.Width * sz.Height * 2)
                f.Stride(0) = sz.Width * 2
            Case VCVideoFormat.YUV422P10
                ' The luma plane uses 2 bytes per sample; each chroma plane has half the width at
                ' 2 bytes, i.e. width bytes per row, so at 1920 wide the stride is 1920 for 960
                ' samples.
                f.Data(0) = Marshal.AllocHGlobal(sz.Width * sz.Height * 2)
                f.Data(1) = Marshal.AllocHGlobal(sz.Width * sz.Height)
                f.Data(2) = Marshal.AllocHGlobal(sz.Width * sz.Height)
                f.Stride(0) = sz.Width * 2
                f.Stride(1) = sz.Width
                f.Stride(2) = sz.Width
            Case Else
                Throw New VCException("Pixel format not supported.")
        End Select
        Return f
    End Function

    ''' <summary>
    ''' Frees every non-zero plane and zeroes each slot, so calling it again on the same frame frees
    ''' nothing more.
    ''' </summary>
    Public Shared Sub FreeFFMemoryFrame(ByRef f As FFFrame)
        For i As Integer = 0 To f.Data.Length - 1
            Dim d As IntPtr = f.Data(i)
            If d <> IntPtr.Zero Then
                Marshal.FreeHGlobal(d)
            End If
            f.Data(i) = IntPtr.Zero
        Next
    End Sub

    ''' <summary>
    ''' Unlisted sample formats fall through to 1 byte.
    ''' </summary>
    Public Shared Function GetBytesPerSample(ByVal f As FFSampleFormat) As Integer
        Select Case f
            Case FFSampleFormat.S16, FFSampleFormat.S16P
                Return 2
            Case FFSampleFormat.F32, FFSampleFormat.F32P, FFSampleFormat.S32, FFSampleFormat.S32P
                Return 4
            Case Else
                Return 1
        End Select
    End Function

    ''' <summary>
    ''' Integer sample format codes for 16-bit signed and 32-bit float samples, kept as plain
    ''' integers rather than FFSampleFormat values.
    ''' </summary>
    Public Const AV_SAMPLE_FMT_S16 As Integer = 1
    Public Const AV_SAMPLE_FMT_FLT As Integer = 3

    ''' <summary>
    ''' Packet flag marking a keyframe, for FFPacket.Flags and the flags of FF_WriteFormat.
    ''' </summary>
    Public Const AV_PKT_FLAG_KEY As Integer = 1

    ''' <summary>
    ''' Only the sign bit set, i.e. Long.MinValue, used as the marker for a timestamp with no value.
    ''' </summary>
    Public Const PTS_NOT_SET As Long = &H8000000000000000L

    ''' <summary>
    ''' Converts a packed UYVY image into the three planes of a frame like the YUV422P10 one
    ''' CreateFFMemoryFrame builds; the step arguments correspond to row strides such as those set
    ''' there.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Sub UYVYToYUV422P10(ByVal src As IntPtr, ByVal srcStep As Integer, ByVal dstY As IntPtr, ByVal dstU As IntPtr, ByVal dstV As IntPtr, ByVal dstStepY As Integer, ByVal dstStepUV As Integer, ByVal width As Integer, ByVal height As Integer)
    End Sub

End Class
