' Wraps the native OpenH264 library as an H.264 video codec. The encoder and decoder are created
' lazily. Their function tables are read from the object's vtable and bound to delegates. Encode
' converts UYVY frames into preallocated unmanaged I420 planes, encodes them and copies the
' bitstream into a reused managed buffer. Decode copies input into an unmanaged buffer, decodes
' without delay and wraps the decoder's plane pointers in a FrameBuffer. DisposeInternal destroys
' both native objects and frees all unmanaged memory.
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Class OpenH264Codec
    Inherits WebRTCVideoCodec

    ''' <summary>
    ''' Relative path to the 64-bit library; every DllImport in this class binds to it.
    ''' </summary>
    Private Const DLL As String = "x64\openh264-1.7.0-win64.dll"
    ''' <summary>
    ''' Sizes the inline layer array in SFrameBSInfo, which must match the native struct for the
    ''' marshalled layout to be correct.
    ''' </summary>
    Private Const MAX_LAYER_NUM_OF_FRAME As Integer = 128


    <DllImport(DLL, EntryPoint:="WelsCreateSVCEncoder")> _
    Private Shared Function WelsCreateSVCEncoder(ByRef ppEncoder As IntPtr) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="WelsDestroySVCEncoder")> _
    Private Shared Sub WelsDestroySVCEncoder(ByVal ppEncoder As IntPtr)
    End Sub

    <DllImport(DLL, EntryPoint:="WelsCreateDecoder")> _
    Private Shared Function WelsCreateDecoder(ByRef ppDecoder As IntPtr) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="WelsDestroyDecoder")> _
    Private Shared Sub WelsDestroyDecoder(ByVal ppDecoder As IntPtr)
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return CODEC_NAME
        End Get
    End Property

    ''' <summary>
    ''' Runs only when no encoder exists yet, so the encoder is initialized with the size of the
    ''' first frame passed to Encode.
    ''' </summary>
    Private Sub CreateEncoder(ByVal sz As Size)
        Dim ret As Integer
        If m_Encoder <> IntPtr.Zero Then Exit Sub

        ret = WelsCreateSVCEncoder(m_Encoder)

        If ret <> 0 Then
            Throw New WebRTCException("Could not create H264 Encoder: " & ret)
        End If

        ' The first pointer in the native object is its vtable. PtrToStructure copies the function
        ' pointers in declaration order, so ISVCEncoderVtbl's field order must match the native
        ' interface.
        Dim tbl As IntPtr = Marshal.ReadIntPtr(m_Encoder)
        m_EncoderTbl = Marshal.PtrToStructure(tbl, GetType(ISVCEncoderVtbl))

        Dim Initialize As EncoderInitialize = Marshal.GetDelegateForFunctionPointer(m_EncoderTbl.Initialize, GetType(EncoderInitialize))

        Dim param As New SEncParamBase
        param.iUsageType = eUsageType.CAMERA_VIDEO_REAL_TIME
        ' m_Bitrate is scaled by 1000, e.g. 500 becomes 500000. m_SetBitRate remembers the applied
        ' value so Encode can detect later changes.
        param.iTargetBitrate = m_Bitrate * 1000
        m_SetBitRate = m_Bitrate
        param.fMaxFrameRate = 30
        param.iPicWidth = sz.Width
        param.iPicHeight = sz.Height
        ' Value 1 is RC_BITRATE_MODE in the RC_MODES enum.
        param.iRCMode = 1

        ret = Initialize(m_Encoder, param)
        If ret <> 0 Then
            DestroyEncoder()
            Throw New WebRTCException("Could not initialize H264 Encoder: " & ret)
        End If

        Dim SetOption As EncoderSetOption = Marshal.GetDelegateForFunctionPointer(m_EncoderTbl.SetOption, GetType(EncoderSetOption))
        ' Counting from zero, 9 is ENCODER_OPTION_RC_FRAME_SKIP in ENCODER_OPTION, so this passes
        ' 0 for that option; the return value is not checked.
        ret = SetOption(m_Encoder, 9, 0)

        m_Encode = Marshal.GetDelegateForFunctionPointer(m_EncoderTbl.EncodeFrame, GetType(EncodeFrame))

        ' Each plane gets MAX_WIDTH*MAX_HEIGHT bytes (2,073,600), enough for a luma plane at the
        ' largest area Encode accepts; the chroma planes need a quarter of that.
        m_SP = New SSourcePicture
        m_SP.iColorFormat = EVideoFormatType.videoFormatI420
        m_SP.iPicWidth = sz.Width
        m_SP.iPicHeight = sz.Height
        ' Both arrays have four entries to match the SizeConst of 4 in SSourcePicture. Only the
        ' first three planes are allocated; the fourth stays IntPtr.Zero.
        m_SP.iStride = New Integer(3) {}
        m_SP.pData = New IntPtr(3) {}
        For i As Integer = 0 To 2
            m_SP.pData(i) = Marshal.AllocHGlobal(MAX_WIDTH * MAX_HEIGHT)
        Next
    End Sub

    ''' <summary>
    ''' Runs once: returns early if a decoder already exists. If Initialize fails, the native object
    ''' is destroyed before throwing, so a later call starts over.
    ''' </summary>
    Private Sub CreateDecoder()
        Dim ret As Integer
        If m_Decoder <> IntPtr.Zero Then Exit Sub

        ret = WelsCreateDecoder(m_Decoder)

        If ret <> 0 Then
            Throw New WebRTCException("Could not create H264 Decoder: " & ret)
        End If

        Dim tbl As IntPtr = Marshal.ReadIntPtr(m_Decoder)
        m_DecoderTbl = Marshal.PtrToStructure(tbl, GetType(ISVCDecoderVtbl))

        Dim Initialize As DecoderInitialize = Marshal.GetDelegateForFunctionPointer(m_DecoderTbl.Initialize, GetType(DecoderInitialize))

        Dim param As New SDecodingParam
        ' Plain AVC bitstreams are expected; the other SDecodingParam fields stay at their zero
        ' defaults.
        param.sVideoProperty.eVideoBsType = VIDEO_BITSTREAM_TYPE.VIDEO_BITSTREAM_AVC

        ret = Initialize(m_Decoder, param)

        If ret <> 0 Then
            DestroyDecoder()
            Throw New WebRTCException("Could not initialize H264 Decoder: " & ret)
        End If

        ' DecodeFrameNoDelay is bound rather than DecodeFrame. The 1 MiB input buffer is allocated
        ' here and bounds the packet size Decode accepts.
        m_Decode = Marshal.GetDelegateForFunctionPointer(m_DecoderTbl.DecodeFrameNoDelay, GetType(DecodeFrameNoDelay))
        m_DecodeBuffer = Marshal.AllocHGlobal(DECODE_BUFFER_SIZE)
    End Sub

    ''' <summary>
    ''' Plane memory is freed only while an encoder exists. A failed Initialize reaches here before
    ''' m_SP has planes, so only the native object is destroyed.
    ''' </summary>
    Private Sub DestroyEncoder()
        If m_Encoder <> IntPtr.Zero Then
            WelsDestroySVCEncoder(m_Encoder)
            m_Encoder = IntPtr.Zero
            If m_SP.pData IsNot Nothing Then
                For Each p In m_SP.pData
                    If p <> IntPtr.Zero Then
                        Marshal.FreeHGlobal(p)
                    End If
                Next
                m_SP.pData = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Frees the unmanaged input buffer along with the native decoder, so CreateDecoder reallocates
    ''' both.
    ''' </summary>
    Private Sub DestroyDecoder()
        If m_Decoder <> IntPtr.Zero Then
            WelsDestroyDecoder(m_Decoder)
            m_Decoder = IntPtr.Zero
            If m_DecodeBuffer <> IntPtr.Zero Then
                Marshal.FreeHGlobal(m_DecodeBuffer)
                m_DecodeBuffer = IntPtr.Zero
            End If
        End If
    End Sub

    Private m_Encoder As IntPtr
    Private m_Decoder As IntPtr

    ''' <summary>
    ''' Only Initialize, EncodeFrame, ForceIntraFrame and SetOption are called. The other fields
    ''' keep the native table's offsets in the right order.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure ISVCEncoderVtbl
        ' (*Initialize)(
        Public Initialize As IntPtr
        ' (*InitializeExt)(
        Public InitializeExt As IntPtr
        ' (*GetDefaultParams)(
        Public GetDefaultParams As IntPtr
        ' (*Uninitialize)(
        Public Uninitialize As IntPtr
        ' (*EncodeFrame)(
        Public EncodeFrame As IntPtr
        ' (*EncodeParameterSets)(
        Public EncodeParameterSets As IntPtr
        ' (*ForceIntraFrame)(
        Public ForceIntraFrame As IntPtr
        ' (*SetOption)(
        Public SetOption As IntPtr
        ' (*GetOption)(
        Public GetOption As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure ISVCDecoderVtbl
        ' (*Initialize)(
        Public Initialize As IntPtr
        ' (*Uninitalize)(
        Public Uninitalize As IntPtr
        ' (*DecodeFrame)(
        Public DecodeFrame As IntPtr
        ' (*DecodeFrameNoDelay)(
        Public DecodeFrameNoDelay As IntPtr
        ' (*DecodeFrame2)(
        Public DecodeFrame2 As IntPtr
        ' (*DecodeParser)(
        Public DecodeParser As IntPtr
        ' (*DecodeFrameEx)(
        Public DecodeFrameEx As IntPtr
        ' (*SetOption)(
        Public SetOption As IntPtr
        ' (*GetOption)(
        Public GetOption As IntPtr
    End Structure

    Private m_EncoderTbl As ISVCEncoderVtbl
    Private m_DecoderTbl As ISVCDecoderVtbl

    Private m_TraceLog As New Trace(AddressOf TraceLog)
    Private Delegate Sub Trace(ByVal context As IntPtr, ByVal level As Integer, ByVal message As IntPtr)

    ''' <summary>
    ''' SVC and DEFAULT share the value 1.
    ''' </summary>
    Public Enum VIDEO_BITSTREAM_TYPE
        VIDEO_BITSTREAM_AVC = 0
        VIDEO_BITSTREAM_SVC = 1
        VIDEO_BITSTREAM_DEFAULT = 1
    End Enum

    Public Enum ERROR_CON_IDC
        ERROR_CON_DISABLE = 0
        ERROR_CON_FRAME_COPY = 1
        ERROR_CON_SLICE_COPY = 2
        ERROR_CON_FRAME_COPY_CROSS_IDR = 3
        ERROR_CON_SLICE_COPY_CROSS_IDR = 4
        ERROR_CON_SLICE_COPY_CROSS_IDR_FREEZE_RES_CHANGE = 5
        ERROR_CON_SLICE_MV_COPY_CROSS_IDR = 6
        ERROR_CON_SLICE_MV_COPY_CROSS_IDR_FREEZE_RES_CHANGE = 7
    End Enum

    Public Enum DECODER_OPTION
        DECODER_OPTION_END_OF_STREAM = 1
        DECODER_OPTION_VCL_NAL = 2
        DECODER_OPTION_TEMPORAL_ID = 3
        DECODER_OPTION_FRAME_NUM = 4
        DECODER_OPTION_IDR_PIC_ID = 5
        DECODER_OPTION_LTR_MARKING_FLAG = 6
        DECODER_OPTION_LTR_MARKED_FRAME_NUM = 7
        DECODER_OPTION_ERROR_CON_IDC = 8
        DECODER_OPTION_TRACE_LEVEL = 9
        DECODER_OPTION_TRACE_CALLBACK = 10
        DECODER_OPTION_TRACE_CALLBACK_CONTEXT = 11
        DECODER_OPTION_GET_STATISTICS = 12
        DECODER_OPTION_GET_SAR_INFO = 13
        DECODER_OPTION_PROFILE = 14
        DECODER_OPTION_LEVEL = 15
    End Enum

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SVideoProperty
        Public size As UInteger
        Public eVideoBsType As VIDEO_BITSTREAM_TYPE
    End Structure

    ''' <summary>
    ''' Holds only two strides: index 0 for luma and index 1 shared by both chroma planes, which is
    ''' why Decode clamps the plane index.
    ''' </summary>
    Private Structure SSysMEMBuffer
        Public iWidth As Integer      ' width of decoded luma
        Public iHeight As Integer     ' height of decoded luma
        Public iFormat As EVideoFormatType       ' either videoFormatI420 or videoFormatNV12
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
        Public iStride() As Integer    ' [2]
    End Structure

    Private Structure SBufferInfo
        Public iBufferStatus As Integer      ' 0: one frame data is not ready; 1: one frame data is ready
        Public uiInBsTimeStamp As Long    ' input BS timestamp
        Public uiOutYuvTimeStamp As Long  ' output YUV timestamp, when bufferStatus is 1.
        Public sSystemBuffer As SSysMEMBuffer
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SDecodingParam
        Public pFilenameRestructed As IntPtr
        Public uiCpuLoad As Integer
        Public uiTargetDqLayer As Byte
        Public eEcActiveIdc As ERROR_CON_IDC
        Public bParseOnly As Byte
        Public sVideoProperty As SVideoProperty
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SLayerBSInfo
        Public uiTemporalId As Byte
        Public uiSpatialId As Byte
        Public uiQualityId As Byte
        Public eFrameType As EVideoFrameType
        Public uiLayerType As Byte
        Public iSubSeqId As Integer
        Public iNalCount As Integer
        Public pNalLengthInByte As IntPtr
        Public pBsBuf As IntPtr
    End Structure

    ''' <summary>
    ''' The 128 layer entries are marshalled inline, so a copy of this structure carries the whole
    ''' layer array.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SFrameBSInfo
        Public iLayerNum As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAX_LAYER_NUM_OF_FRAME)>
        Public sLayerInfo() As SLayerBSInfo
        Public eFrameType As EVideoFrameType
        Public iFrameSizeInBytes As Integer
        Public uiTimeStamp As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SSourcePicture
        Public iColorFormat As EVideoFormatType

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public iStride() As Integer   '[4];

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
        Public pData() As IntPtr       ' [4];

        Public iPicWidth As Integer
        Public iPicHeight As Integer
        Public uiTimeStamp As Long
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Private Structure SEncParamBase
        Public iUsageType As eUsageType
        Public iPicWidth As Integer
        Public iPicHeight As Integer
        Public iTargetBitrate As Integer
        Public iRCMode As RC_MODES
        Public fMaxFrameRate As Single
    End Structure

    Private Delegate Function EncoderInitialize(ByVal encoder As IntPtr, ByRef pParam As SEncParamBase) As Integer
    Private Delegate Function EncoderSetOption(ByVal encoder As IntPtr, ByVal eOptionId As ENCODER_OPTION, ByRef pOption As Integer) As Integer
    Private Delegate Function EncoderForceIntraFrame(ByVal encoder As IntPtr, <MarshalAs(UnmanagedType.I1)> ByVal bIDR As Boolean, ByVal iLayerId As Integer) As Integer
    Private Delegate Function EncodeFrame(ByVal encoder As IntPtr, ByRef kpSrcPic As SSourcePicture, ByRef pBsInfo As SFrameBSInfo) As Integer
    Private Delegate Function EncodeParameterSets(ByVal encoder As IntPtr, ByRef pBsInfo As SFrameBSInfo) As Integer

    Private Delegate Function DecoderInitialize(ByVal decoder As IntPtr, ByRef pParam As SDecodingParam) As Integer

    Private Delegate Function DecoderSetOption(ByVal decoder As IntPtr, ByVal eOptionId As DECODER_OPTION, ByRef pOption As Integer) As Integer
    Private Delegate Function DecoderSetOptionPtr(ByVal decoder As IntPtr, ByVal eOptionId As DECODER_OPTION, ByRef pOption As IntPtr) As Integer


    ''' <summary>
    ''' ppDst receives up to three plane pointers owned by the decoder; Decode passes a four-element
    ''' array.
    ''' </summary>
    Private Delegate Function DecodeFrameNoDelay(ByVal decoder As IntPtr, ByVal pSrc As IntPtr, ByVal iSrcLen As Integer, ByVal ppDst() As IntPtr, ByRef pDstInfo As SBufferInfo) As DECODING_STATE
    Private m_Encode As EncodeFrame = Nothing
    Private m_Decode As DecodeFrameNoDelay = Nothing

    ''' <summary>
    ''' dsErrorFree is zero, so any set bit marks a non-clean decode.
    ''' </summary>
    <FlagsAttribute()> _
    Public Enum DECODING_STATE
        dsErrorFree = &H0        ' bit for success decoding
        dsFramePending = &H1        ' bit for NEED more output call for getting next frame
        dsRefLost = &H2        ' bit for error in decoding current access unit
        dsBitstreamError = &H4        ' bit for error in parsing bitstream
        dsDepLayerLost = &H8        ' bit foriDependencyId lost dependency
        dsNoParamSets = &H10       ' bit for MISS parameter sets to decode VLC/slice
        dsDataErrorConcealed = &H20       ' bit for current data error concealed specified
        dsInvalidArgument = &H1000     ' bit for invalid argument
        dsInitialOptExpected = &H2000     ' bit for initial
        dsOutOfMemory = &H4000     ' bit for out of memory access
        dsDstBufNeedExpan = &H8000     ' bit for insufficiect memory when decoding current frame
    End Enum

    Private Enum RC_MODES
        RC_QUALITY_MODE = 0
        RC_BITRATE_MODE = 1
        RC_BUFFERBASED_MODE = 2
        RC_TIMESTAMP_MODE = 3
        RC_BITRATE_MODE_POST_SKIP = 4
        RC_OFF_MODE = (-1)
    End Enum

    Public Enum ENCODER_OPTION
        ENCODER_OPTION_DATAFORMAT             ' avc stream format , please refer to EAVCEncoderDataFormat
        ENCODER_OPTION_IDR_INTERVAL               ' the interval of each IDR
        ENCODER_OPTION_SVC_ENCODE_PARAM_BASE           ' base param
        ENCODER_OPTION_SVC_ENCODE_PARAM_EXT           ' complete param
        ENCODER_OPTION_FRAME_RATE                 ' current frame rate
        ENCODER_OPTION_BITRATE                    ' current bitrate
        ENCODER_OPTION_MAX_BITRATE                ' maximum bitrate
        ENCODER_OPTION_INTER_SPATIAL_PRED             ' whether support inter-spatial prediction
        ENCODER_OPTION_RC_MODE                    ' rate control mode 
        ENCODER_OPTION_RC_FRAME_SKIP              ' whether the frame skip is enabled, it will works with RC_QUALITY_MODE 
        ENCODER_PADDING_PADDING                   ' whether the padding is enabled, it will works with RC_BITRATE_MODE and RC_QUALITY_MODE
        ENCODER_OPTION_PROFILE                    ' encoder's profile, using internally
        ENCODER_OPTION_LEVEL                  ' encoder's level, using internally
        ENCODER_OPTION_NUMBER_REF             ' number of reference frame
        ENCODER_OPTION_DELIVERY_STATUS            ' whether need to call the callback to indicate the information of frame to be dropped
        ENCODER_LTR_RECOVERY_REQUEST          ' LTR recovery request
        ENCODER_LTR_MARKING_FEEDBACK          ' LTR marking 
        ENCODER_LTR_MARKING_PERIOD            ' LTR marking preiod
        ENCODER_OPTION_LTR                        ' Enable LTR 
        ENCODER_OPTION_COMPLEXITY             ' the complex setting of encoder
        ENCODER_OPTION_ENABLE_SSEI                ' enable/disable SSEI info
        ENCODER_OPTION_ENABLE_PREFIX_NAL_ADDING
        ENCODER_OPTION_ENABLE_SPS_PPS_ID_ADDITION
        ENCODER_OPTION_CURRENT_PATH           ' current path
        ENCODER_OPTION_DUMP_FILE              ' dump layer reconstruct frame to a specised file
        ENCODER_OPTION_TRACE_LEVEL            ' trace info based on the trace level
        ENCODER_OPTION_TRACE_CALLBACK           ' a void (*)(void* context, int, const char*) function which responding for dumped trace info will be called back
        ENCODER_OPTION_TRACE_CALLBACK_CONTEXT     ' context info of trace callback
        ENCODER_OPTION_GET_STATISTICS              ' get coding statistics
        ENCODER_OPTION_STATISTICS_LOG_INTERVAL   ' log interval in terms of the number of frames
        ENCODER_OPTION_IS_LOSSLESS_LINK           ' Does lossless link
        ENCODER_OPTION_BITS_VARY_PERCENTAGE  ' deview the minimum bits vary percent than previous count (only be used for debugging info before release)
    End Enum

    Public Enum LAYER_NUM
        SPATIAL_LAYER_0 = 0       ' first spatial layer
        SPATIAL_LAYER_1           ' second spatial layer
        SPATIAL_LAYER_2           ' third spatial layer
        SPATIAL_LAYER_3           ' fourth spatial layer
        SPATIAL_LAYER_ALL         ' all spatial layers
    End Enum


    Private Structure SBitrateInfo
        Public iLayer As LAYER_NUM
        Public iBitrate As Integer
    End Structure

    Private Delegate Function EncoderSetOptionPtr(ByVal encoder As IntPtr, ByVal eOptionId As ENCODER_OPTION, ByRef pOption As IntPtr) As Integer
    Private Delegate Function EncoderSetOptionBitrate(ByVal encoder As IntPtr, ByVal eOptionId As ENCODER_OPTION, ByRef pOption As SBitrateInfo) As Integer

    Private m_SP As SSourcePicture
    Private m_DecodeBuffer As IntPtr
    Private m_SetBitRate As Integer = 0

    Private Enum EVideoFrameType
        videoFrameTypeInvalid    ' encoder not ready or parameters are invalidate
        videoFrameTypeIDR        ' IDR frame in H.264
        videoFrameTypeI          ' I frame type
        videoFrameTypeP          ' P frame type
        videoFrameTypeSkip       ' skip the frame based encoder kernel
        videoFrameTypeIPMixed    ' a frame where I and P slices are mixing, not supported yet
    End Enum

    Private Const MAX_WIDTH As Integer = 1920
    Private Const MAX_HEIGHT As Integer = 1080
    Private Const DECODE_BUFFER_SIZE As Integer = 1048576

    Private Enum eUsageType
        CAMERA_VIDEO_REAL_TIME = 0        ' camera video for real-time communication
        SCREEN_CONTENT_REAL_TIME = 1      ' screen content signal
        CAMERA_VIDEO_NON_REAL_TIME = 2    ' camera video for non-real time communication
    End Enum

    Public Enum EVideoFormatType
        videoFormatRGB = 1
        videoFormatRGBA = 2
        videoFormatRGB555 = 3
        videoFormatRGB565 = 4
        videoFormatBGR = 5
        videoFormatBGRA = 6
        videoFormatABGR = 7
        videoFormatARGB = 8
        videoFormatYUY2 = 20
        videoFormatYVYU = 21
        videoFormatUYVY = 22
        videoFormatI420 = 23
        videoFormatYV12 = 24
        videoFormatInternal = 25
        videoFormatNV12 = 26
        videoFormatVFlip = &H80000000
    End Enum

    ''' <summary>
    ''' Packets over 1 MiB return Nothing before the decoder is touched, leaving m_NeedKeyFrame
    ''' unchanged. Otherwise the packet is copied to unmanaged memory, decoded, and a frame is
    ''' returned only when the decoder reports one ready.
    ''' </summary>
    Public Overrides Function Decode(ByVal data As WebRTCData) As FrameBuffer
        Dim dsp As DECODING_STATE
        Dim r() As IntPtr = New IntPtr(3) {}

        If data.Length > DECODE_BUFFER_SIZE Then
            Return Nothing
        End If

        CreateDecoder()
        Marshal.Copy(data.Data, data.Index, m_DecodeBuffer, data.Length)

        Dim info As New SBufferInfo

        dsp = m_Decode(m_Decoder, m_DecodeBuffer, data.Length, r, info)
        ' Any non-zero state, including dsFramePending, requests a key frame; only a fully clean
        ' decode clears the request.
        If dsp <> DECODING_STATE.dsErrorFree Then
            m_NeedKeyFrame = True
        Else
            m_NeedKeyFrame = False
        End If
        ' The plane pointers come straight from the decoder's output array.
        If info.iBufferStatus = 1 Then
            Dim p() As FramePlane = New FramePlane(2) {}
            For i As Integer = 0 To p.Length - 1
                Dim ii As Integer = i
                ' Planes 1 and 2 both use iStride(1), e.g. luma stride 640 and chroma stride 320
                ' for both U and V.
                If ii > 1 Then ii = 1
                p(i) = New FramePlane(r(i), info.sSystemBuffer.iStride(ii))
            Next
            Return New FrameBuffer(info.sSystemBuffer.iWidth, info.sSystemBuffer.iHeight, p, FrameFormat.I420)
        End If
        Return Nothing
    End Function

    Private m_EncodeBuffer() As Byte

    Public Overrides Function Encode(ByVal frame As UYVYBuffer) As WebRTCData
        Dim info As SFrameBSInfo
        Dim ret As Integer

        ' Area is compared, not each side: 1280x720 = 921,600 passes against 2,073,600. CLng
        ' avoids Integer overflow in the products.
        If CLng(frame.Width) * CLng(frame.Height) > CLng(MAX_WIDTH) * CLng(MAX_HEIGHT) Then
            Return Nothing
        End If

        CreateEncoder(frame.Size)

        ' Applies a changed m_Bitrate to all spatial layers through the SetOption slot, rebound
        ' with a signature taking SBitrateInfo. m_SetBitRate is updated whatever the return code.
        If m_SetBitRate <> m_Bitrate Then
            Dim SetOption As EncoderSetOptionBitrate = Marshal.GetDelegateForFunctionPointer(m_EncoderTbl.SetOption, GetType(EncoderSetOptionBitrate))
            Dim x As New SBitrateInfo
            x.iLayer = LAYER_NUM.SPATIAL_LAYER_ALL
            x.iBitrate = m_Bitrate * 1000
            ret = SetOption(m_Encoder, ENCODER_OPTION.ENCODER_OPTION_BITRATE, x)
            m_SetBitRate = m_Bitrate
            If ret <> 0 Then
            End If

        End If
        m_SP.iPicWidth = frame.Width
        m_SP.iPicHeight = frame.Height
        ' The slash is floating division, and assigning to Integer rounds half to even: width 641
        ' gives chroma stride 320, width 643 gives 322.
        m_SP.iStride(0) = frame.Width
        m_SP.iStride(1) = frame.Width / 2
        m_SP.iStride(2) = frame.Width / 2
        ' For example, a TimestampTicks of 10,000,000 becomes 1000.
        m_SP.uiTimeStamp = frame.TimestampTicks / 10000

        ' ForceIntraFrame is called with bIDR True and layer -1 when DoKeyFrame requests a key
        ' frame; its result is ignored.
        If DoKeyFrame() Then
            Dim ForceIntraFrame As EncoderForceIntraFrame = Marshal.GetDelegateForFunctionPointer(m_EncoderTbl.ForceIntraFrame, GetType(EncoderForceIntraFrame))
            ret = ForceIntraFrame(m_Encoder, True, -1)
            If ret <> 0 Then
            End If
        End If

        ' A managed buffer takes the BP conversion routine; a native pointer takes the plain one.
        ' Both write into the preallocated I420 planes.
        If frame.Buffer IsNot Nothing Then
            VP8Unmanaged.UYVYToI420BP(frame.Buffer, frame.Stride, _
                              m_SP.pData(0), m_SP.iStride(0), _
                              m_SP.pData(1), m_SP.iStride(1), _
                              m_SP.pData(2), m_SP.iStride(2), frame.Width, frame.Height)
        ElseIf frame.NativeBuffer <> IntPtr.Zero Then
            VP8Unmanaged.UYVYToI420(frame.NativeBuffer, frame.Stride, _
                    m_SP.pData(0), m_SP.iStride(0), _
                    m_SP.pData(1), m_SP.iStride(1), _
                    m_SP.pData(2), m_SP.iStride(2), frame.Width, frame.Height)
        End If

        info = New SFrameBSInfo

        ' Encoding failures, skipped frames and invalid frames all return Nothing, so callers must
        ' handle Nothing as "no output this call".
        ret = m_Encode(m_Encoder, m_SP, info)
        If ret <> 0 Then
            Return Nothing
        End If

        If info.eFrameType = EVideoFrameType.videoFrameTypeSkip Or info.eFrameType = EVideoFrameType.videoFrameTypeInvalid Then
            Return Nothing
        End If

        ' Copies iFrameSizeInBytes bytes, starting at the first layer's buffer, into the 1 MiB
        ' managed buffer.
        Marshal.Copy(info.sLayerInfo(0).pBsBuf, m_EncodeBuffer, 0, info.iFrameSizeInBytes)

        Dim dat As New WebRTCData

        ' The returned data references m_EncodeBuffer itself, so the next Encode call overwrites
        ' its contents.
        dat.Data = m_EncodeBuffer
        dat.Index = 0
        dat.Length = info.iFrameSizeInBytes
        Return dat
    End Function

    Protected Overrides Sub DisposeInternal()
        DestroyDecoder()
        DestroyEncoder()
        MyBase.DisposeInternal()
    End Sub

    Public Sub New()
        ' Sizes the reused output buffer to 1 MiB (1048576 bytes), the most one encoded frame can
        ' be copied into.
        ReDim m_EncodeBuffer(1048576 - 1)
    End Sub

    Private Sub TraceLog(ByVal context As IntPtr, ByVal level As Integer, ByVal message As IntPtr)

    End Sub

    ''' <summary>
    ''' Scans the start of an Annex B packet for an H.264 NAL header. It returns True for NAL types
    ''' 5 (IDR slice), 7 (SPS) or 8 (PPS), looking past one access unit delimiter.
    ''' </summary>
    Public Shared Function IsKeyFrame(ByVal data As WebRTCData) As Boolean
        Dim x As Integer = 3
        Dim ret As Byte
        If data.Length <= x Then
            Return False
        End If
        ' Only byte 3 is checked: if it is 1, a four-byte start code is assumed, otherwise three
        ' bytes. E.g. 00 00 00 01 67 gives x = 4 and type 0x67 And 0x1F = 7, a key frame.
        If data.Data(data.Index + 3) = 1 Then
            x = 4
        End If
        If data.Length <= x Then
            Return False
        End If
        ret = data.Data(data.Index + x) And CType(&H1F, Byte)

        ' Type 9 is an access unit delimiter of two bytes, so the next header sits after it and
        ' another start code: offset 10 for x = 4, 8 for x = 3. If the packet is too short, ret
        ' stays 9 and the result is False.
        If ret = CType(9, Byte) Then
            Dim u As Integer = x + 2 + x
            If data.Length > u Then
                ret = data.Data(data.Index + u) And CType(&H1F, Byte)
            End If
        End If
        If ret = CType(5, Byte) Or ret = CType(8, Byte) Or ret = CType(7, Byte) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' The encoder cannot be created here because it needs the first frame's size, so only the
    ''' decoder is created eagerly.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal encode As Boolean)
        If encode Then
        Else
            CreateDecoder()
        End If
    End Sub

    Public Const CODEC_NAME As String = "H264"

End Class
