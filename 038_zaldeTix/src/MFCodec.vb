' Wraps a Media Foundation transform as a video decoder or encoder. The constructor finds and
' activates a matching transform, unlocks it when it is asynchronous, and hands it a Direct3D
' device manager when the transform accepts one. SetInputType comes next; it negotiates the output
' type or builds the frame pools, starts event handling for async transforms, and begins
' streaming. Callers then alternate WriteFrame, which pushes samples through ProcessInput, and
' ReadFrame, which pulls them through ProcessOutput and renegotiates the output type on a stream
' change. For async transforms, both calls are gated by counters that ReadAllEvents fills from
' queued transform events.
Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation
Imports System.Text

Public Class MFCodec
    Inherits MFBase

    ''' <summary>
    ''' Major type and subtype passed to the constructor; the transform is searched for with these.
    ''' </summary>
    Private m_Major As Guid
    Private m_Sub As Guid
    Private m_HWDevice As VCDevice
    ''' <summary>
    ''' True for a decoder. It selects the search category, the output subtype, the setup path in
    ''' SetInputType and how output formats are derived.
    ''' </summary>
    Private m_Decode As Boolean
    Private m_Codec As IMFTransform
    ''' <summary>
    ''' Set when UnlockAsyncMFT succeeds; it switches reads and writes to the event-counted path.
    ''' </summary>
    Private m_Async As Boolean = False

    Private Shared CODECAPI_AVLowLatencyMode As New Guid("9c27891a-ed7a-40e1-88e8-b22727a024ee")
    Private Shared MF_SA_D3D11_AWARE As New Guid("206b4fc8-fcf9-4c51-afe3-9764369e33a0")
    Private Shared MF_SA_MINIMUM_OUTPUT_SAMPLE_COUNT As New Guid("851745d5-c3d6-476d-9527-498ef2d10d18")
    Private Shared CODECAPI_AVEncLowPowerEncoder As New Guid("b668d582-8bad-4f6a-9141-375a95358b6d")
    Public Shared CODECAPI_AVEncMPVGOPSize As New Guid("95f31b26-95a4-41aa-9303-246a7fc6eef1")
    Public Shared CODECAPI_AVEncVideoForceKeyFrame As New Guid("398c1b98-8353-475a-9ef2-8f265d260345")


    Private m_InputType As IMFMediaType

    Private m_InputID As Integer
    Private m_Length As Integer

    Private m_OutputType As IMFMediaType
    Private m_OutputID As Integer

    ''' <summary>
    ''' Subtype that ConfigureOutputType accepts from the transform: NV12 for decoders, the
    ''' requested subtype for encoders.
    ''' </summary>
    Private m_OutputSubType As Guid

    Private m_Events As MFMediaEventHandler

    ''' <summary>
    ''' Input pool, built only for encoders in Initialize; ReadFrame releases timestamps back into
    ''' it as outputs arrive.
    ''' </summary>
    Private m_InFrames As MFFramePool
    ''' <summary>
    ''' Output pool; stays Nothing when the transform supplies its own output samples.
    ''' </summary>
    Private m_OutFrames As MFFramePool
    ''' <summary>
    ''' Output description rebuilt on every output type change; frames returned by ReadFrame and the
    ''' output pool are shaped by it.
    ''' </summary>
    Private m_OutFormat As VCVideoInfo

    ''' <summary>
    ''' Count of METransformHaveOutput events not yet consumed by ReadFrame; changed with
    ''' Interlocked.
    ''' </summary>
    Private m_AsyncHasOutput As Integer
    ''' <summary>
    ''' Count of METransformNeedInput events not yet consumed by WriteFrame.
    ''' </summary>
    Private m_AsyncNeedInput As Integer

    Private Const E_NOTIMPL As Integer = -2147467263

    ''' <summary>
    ''' Queries the blob size first and then copies exactly that many bytes. Returns Nothing when no
    ''' output type is set or the type carries no sequence header.
    ''' </summary>
    Public Function GetSequenceHeader() As Byte()
        If m_OutputType IsNot Nothing Then
            Dim sz As Integer = 0
            m_OutputType.GetBlobSize(MFAttributesClsid.MF_MT_MPEG_SEQUENCE_HEADER, sz)
            If sz > 0 Then
                Dim b(sz - 1) As Byte
                m_OutputType.GetBlob(MFAttributesClsid.MF_MT_MPEG_SEQUENCE_HEADER, b, sz, sz)
                Return b
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Releases in dependency order: converter, event handler and transform first, then media
    ''' types, frame pools and finally the base class.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If Not m_D3DConvert Is Nothing Then
            m_D3DConvert.Dispose()
            m_D3DConvert = Nothing
        End If

        If Not m_Events Is Nothing Then
            m_Events.Dispose()
            m_Events = Nothing
        End If

        If Not m_Codec Is Nothing Then
            Marshal.ReleaseComObject(m_Codec)
            m_Codec = Nothing
        End If

        If Not m_InputType Is Nothing Then
            Marshal.ReleaseComObject(m_InputType)
            m_InputType = Nothing
        End If

        ClearOutputType()

        If Not m_InFrames Is Nothing Then
            m_InFrames.Dispose()
            m_InFrames = Nothing
        End If
        If Not m_OutFrames Is Nothing Then
            m_OutFrames.Dispose()
            m_OutFrames = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    Public Shared Function SubtypeFromFourCC(fcc As String) As Guid
        Dim f As New FourCC(fcc)
        Return f.ToMediaSubtype
    End Function

    ''' <summary>
    ''' Any failing HRESULT becomes an exception, so the result always has both major type and
    ''' subtype set.
    ''' </summary>
    Public Shared Function CreateType(majorType As Guid, subType As Guid) As IMFMediaType
        Dim res As IMFMediaType = Nothing
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(MFExtern.MFCreateMediaType(res))
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(res.SetGUID(MFAttributesClsid.MF_MT_MAJOR_TYPE, majorType))
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(res.SetGUID(MFAttributesClsid.MF_MT_SUBTYPE, subType))
        Return res
    End Function

    ''' <summary>
    ''' The transform has to reject a bad type before it is stored. Encoders then build stream IDs,
    ''' pools and events. Decoders keep stream IDs at 0 and negotiate an output type first. Both
    ''' paths end by notifying begin streaming.
    ''' </summary>
    Public Sub SetInputType(t As IMFMediaType)
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(m_Codec.SetInputType(0, t, MFTSetTypeFlags.None))
        m_InputType = t
        If Not m_Decode Then
            '
            'Encoder
            '
            Initialize()
        Else
            '
            'Decoder - we set input type, then negotiate output type
            '
            ConfigureOutputType()
            BeginEvents()
        End If
        BeginStreaming()
    End Sub

    Public Sub SetOutputType(t As IMFMediaType)
        SetOutputTypeInternal(t)
    End Sub

    Private Sub ClearOutputType()
        If Not m_OutputType Is Nothing Then
            Marshal.ReleaseComObject(m_OutputType)
            m_OutputType = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The transform must accept the type before the previous one is released, so a rejection
    ''' leaves the old type and format in place. The stored type becomes owned here and is released
    ''' on the next change or on disposal.
    ''' </summary>
    Private Sub SetOutputTypeInternal(t As IMFMediaType)
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(m_Codec.SetOutputType(0, t, MFTSetTypeFlags.None))
        ClearOutputType()

        m_OutputType = t

        Dim st As Guid = Guid.Empty
        t.GetGUID(MFAttributesClsid.MF_MT_SUBTYPE, st)

        Dim size = MFHelper.GetFrameSize(t)
        Dim strd As Integer = 0
        Dim f As VCVideoFormat = VCVideoFormat.None
        Dim frameRate As Integer = MFHelper.GetFrameRate(t)

        ' Only decoders take pixel format and stride from the type. Hardware modes override the
        ' format so that ReadFrame wraps surfaces or textures; encoders keep format None and
        ' stride 0.
        If m_Decode Then
            f = MFHelper.GetVCVideoFormatFromSubType(st)
            If m_HW9 Then
                f = VCVideoFormat.D3D9Surface
            End If
            If m_HW11 Then
                f = VCVideoFormat.D3D11Texture
            End If

            t.GetUINT32(MFAttributesClsid.MF_MT_DEFAULT_STRIDE, strd)

            VCLogging.WriteInfo("Codec.NewFormat: " & size.ToString & "," & frameRate)
        End If

        ' The stride array has a single entry, so only one plane stride is carried in the format.
        m_OutFormat = New VCVideoInfo(0, f, size, frameRate, {strd}, MFHelper.GetDisplayRectangle(t))
    End Sub

    ''' <summary>
    ''' Walks the transform's available output types by index until the call fails, and takes the
    ''' first one whose subtype equals m_OutputSubType. For example, with NV12 at index 2, types 0
    ''' and 1 are released and type 2 is kept. If none matches, it throws.
    ''' </summary>
    Private Sub ConfigureOutputType()
        Dim typeID As Integer = 0
        Dim mt As IMFMediaType = Nothing
        Do Until m_Codec.GetOutputAvailableType(m_OutputID, typeID, mt) <> 0
            Dim st As New Guid
            If mt.GetGUID(MFAttributesClsid.MF_MT_SUBTYPE, st) = 0 Then
                If st = m_OutputSubType Then
                    SetOutputTypeInternal(mt)

                    'We need to recreate out frames at this point because output type has changed so stride, format and size is different
                    ConfigureOutputFramePool()

                    Exit Sub
                Else
                    Marshal.ReleaseComObject(mt)
                End If
            Else
                Marshal.ReleaseComObject(mt)
            End If

            typeID = typeID + 1
        Loop

        Throw New VCException("Failed to configure output type.")
    End Sub

    ''' <summary>
    ''' Stream info has to be read after the output type is set, because the buffer size follows the
    ''' type. Old output frames are disposed even when no new pool is made.
    ''' </summary>
    Private Sub ConfigureOutputFramePool()
        Dim sin As New MFTOutputStreamInfo
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(m_Codec.GetOutputStreamInfo(m_OutputID, sin))
        ClearOutFrames()

        'MFTs that return this flag operate the same like D3D handover and provide their own
        'samples on every call
        If CInt(sin.dwFlags) <> (CInt(sin.dwFlags) Or &H100) Then
            m_OutFrames = New MFFramePool(sin.cbSize, m_OutputSampleCount, m_OutFormat)
        End If

        ' The converter is resized to the new output format so conversions after a stream change
        ' match it.
        If Not m_D3DConvert Is Nothing Then
            m_D3DConvert.Configure(m_OutFormat.Size, m_OutFormat.Interval, m_OutFormat.DisplayRectangle, m_OutputSampleCount)
        End If
    End Sub

    Private Sub ClearOutFrames()
        If Not m_OutFrames Is Nothing Then
            m_OutFrames.Dispose()
            m_OutFrames = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Encoder setup. It reads m_OutFormat, which is assigned in SetOutputTypeInternal, so for an
    ''' encoder SetOutputType has to be called before SetInputType.
    ''' </summary>
    Private Sub Initialize()
        Dim inputs(0) As Integer
        Dim outputs(0) As Integer
        ' If the transform cannot report stream IDs, both IDs keep their default of 0.
        If m_Codec.GetStreamIDs(1, inputs, 1, outputs) = 0 Then
            m_InputID = inputs(0)
            m_OutputID = outputs(0)
        End If

        Dim inS As New MFTInputStreamInfo
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(m_Codec.GetInputStreamInfo(m_InputID, inS))

        ' Five input frames of m_Length bytes, described as NV12 at the output frame size.
        m_InFrames = New MFFramePool(m_Length, 5, New VCVideoInfo(m_InputID, VCVideoFormat.NV12, m_OutFormat.Size, 0, New Integer() {0}, New VCRectangle(0, 0, m_OutFormat.Size)))

        ConfigureOutputFramePool()
        BeginEvents()
    End Sub

    ''' <summary>
    ''' Synchronous transforms get no event handler, so ReadAllEvents does nothing for them.
    ''' </summary>
    Private Sub BeginEvents()
        If IsAsync() Then
            m_Events = New MFMediaEventHandler(m_Codec)
            m_Codec.ProcessMessage(MFTMessageType.NotifyStartOfStream, Nothing)
        End If
    End Sub

    Private Sub BeginStreaming()
        m_Codec.ProcessMessage(MFTMessageType.NotifyBeginStreaming, Nothing)
    End Sub

    ''' <summary>
    ''' Only tests for presence; the found activation object is released at once.
    ''' </summary>
    Public Shared Function IsVideoCodecAvailable(subType As Guid, decode As Boolean, hw As Boolean) As Boolean
        Dim tmp = FindFirstCodec(MFMediaType.Video, subType, decode, hw)
        If tmp Is Nothing Then
            Return False
        End If
        Runtime.InteropServices.Marshal.ReleaseComObject(tmp)
        Return True
    End Function

    ''' <summary>
    ''' Enumerates decoders by input type or encoders by output type, leaving out hardware
    ''' transforms when hw is False. With no name filter the first entry is returned. With a filter,
    ''' the first entry whose friendly name contains the text, ignoring case, is returned. Returns
    ''' Nothing when nothing matches or nothing was enumerated.
    ''' </summary>
    Public Shared Function FindFirstCodec(majorType As Guid, subType As Guid, decode As Boolean, hw As Boolean, Optional friendlyNameMach As String = "") As IMFActivate
        Dim tmp As IMFActivate = Nothing
        Dim flags As MFT_EnumFlag = MFT_EnumFlag.All

        If Not hw Then
            flags = flags And (Not MFT_EnumFlag.Hardware)
        End If
        Dim tt As New MFT_REGISTER_TYPE_INFO
        tt.guidMajorType = majorType
        tt.guidSubType = subType

        Dim pp As IntPtr = Nothing
        Dim ppCount As Integer = 0
        If decode Then
            Runtime.InteropServices.Marshal.ThrowExceptionForHR(MFExtern.MFTEnumEx(MFTransformCategory.MFT_CATEGORY_VIDEO_DECODER, flags, tt, Nothing, pp, ppCount))
        Else
            Runtime.InteropServices.Marshal.ThrowExceptionForHR(MFExtern.MFTEnumEx(MFTransformCategory.MFT_CATEGORY_VIDEO_ENCODER, flags, Nothing, tt, pp, ppCount))
        End If

        Try
            For co As Integer = 0 To ppCount - 1
                ' Each array entry carries its own reference. The wrapper made from it holds a
                ' separate one, so the raw pointer is released in Finally whether or not that
                ' entry is kept.
                Dim ep As IntPtr = Marshal.ReadIntPtr(pp, IntPtr.Size * co)
                Try
                    tmp = Marshal.GetObjectForIUnknown(ep)
                    If Not String.IsNullOrEmpty(friendlyNameMach) Then
                        Dim fn = GetFriendlyName(tmp)
                        If Not String.IsNullOrEmpty(fn) Then
                            If fn.ToLower.Contains(friendlyNameMach.ToLower) Then
                                Exit For
                            Else
                                VCLogging.WriteInfo("VCCodec.FindNameMismatch: " & fn & "," & friendlyNameMach)
                            End If
                            Marshal.ReleaseComObject(tmp)
                            tmp = Nothing
                        Else
                            VCLogging.WriteWarning("VCCodec.CodecMissingName")
                            Marshal.ReleaseComObject(tmp)
                            tmp = Nothing
                        End If
                    Else
                        Exit For
                    End If
                Finally
                    Marshal.Release(ep)
                End Try
            Next
        Finally
            ' The pointer array itself is allocated by the enumeration and has to be freed here,
            ' after every entry has been released.
            Marshal.FreeCoTaskMem(pp)
        End Try

        Return tmp
    End Function

    'We need to do this so that GetFriendlyName does not get truncated when calling it from VB.NET code
    Private Shared Function GetFriendlyName(t As IMFActivate) As String
        ' Reads up to 4096 characters; any failing HRESULT yields an empty string instead of an
        ' exception.
        Dim sb As New StringBuilder(4096)
        If t.GetString(MFAttributesClsid.MFT_FRIENDLY_NAME_Attribute, sb, 4096, Nothing) = 0 Then
            Return sb.ToString
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Hardware search is used only when a device is given. Everything in SetInputType depends on
    ''' the async flag, codec API and D3D mode chosen here.
    ''' </summary>
    Public Sub New(majorType As Guid, subType As Guid, hwDevice As VCDevice, decode As Boolean, inputSize As Integer)
        Dim tt As Integer = 0
        Dim finHW As Boolean = True

        If hwDevice Is Nothing Then
            finHW = False
            If Not decode Then
                hwDevice = Nothing
            End If
        End If

        m_Major = majorType
        m_Sub = subType
        m_HWDevice = hwDevice
        m_Decode = decode
        m_Length = inputSize
        If m_Decode Then
            m_OutputSubType = MFMediaType.NV12
        Else
            m_OutputSubType = subType
        End If

        Dim act As IMFActivate = Nothing


        'Depending on out encoding method - i.e. we may want a NVidia encoded for CBR, etc we use this code
        If Not decode And finHW Then
            act = FindFirstCodec(majorType, subType, decode, finHW, "nvidia")
        End If
        If act Is Nothing Then
            act = FindFirstCodec(majorType, subType, decode, finHW)
        End If

        If act Is Nothing Then
            Throw New VCException("Requested codec is not installed on this PC: " & MFHelper.GetVCVideoFormatFromSubType(subType).ToString)
        End If
        If Not m_Decode Then
            Dim mN As New StringBuilder(4096)
            tt = act.GetString(MFAttributesClsid.MFT_FRIENDLY_NAME_Attribute, mN, 4096, Nothing)
            If tt = 0 Then
                VCLogging.WriteInfo("VCCodec.HardwareName: " & mN.ToString)
            Else
                If finHW Then
                    VCLogging.WriteInfo("VCCodec.NoHardwareFound")
                End If
            End If
        End If

        act.ActivateObject(GetType(IMFTransform).GUID, m_Codec)
        Marshal.ReleaseComObject(act)

        ' If activation produced no transform, a hardware encoder gets one retry with the first
        ' unfiltered entry before the constructor gives up.
        If m_Codec Is Nothing Then
            If Not decode And finHW Then
                act = FindFirstCodec(majorType, subType, decode, finHW, "")
                VCLogging.WriteInfo("VCCodec.SecondTryHardwareName: " & GetFriendlyName(act))
                act.ActivateObject(GetType(IMFTransform).GUID, m_Codec)
                Marshal.ReleaseComObject(act)
            End If

            If m_Codec Is Nothing Then
                Throw New VCException("Requested codec is not currently available on this PC: " & MFHelper.GetVCVideoFormatFromSubType(subType).ToString)
            End If
        End If
        ' A zero result means the transform is asynchronous and now unlocked.
        If UnlockAsyncMFT(m_Codec) = 0 Then
            m_Async = True
        End If
        If TypeOf (m_Codec) Is ICodecAPI Then
            m_CodecAPI = m_Codec
            If Not m_Decode Then
                ' Low power is requested only for encoders that have a device asking for it; a
                ' rejection is logged, not thrown.
                If Not m_HWDevice Is Nothing Then
                    If m_HWDevice.LowPowerEncoder Then
                        Dim u As UInt32 = 1
                        tt = m_CodecAPI.SetValue(CODECAPI_AVEncLowPowerEncoder, u)
                        If tt = 0 Then
                            VCLogging.WriteInfo("Encoder.LowPowerEncoderEnabled")
                        Else
                            VCLogging.WriteInfo("Encoder.LowPowerEncoderNotAvailable: " & tt)
                        End If
                    Else
                        VCLogging.WriteInfo("Encoder.LowPowerEncoderDisabled")
                    End If
                End If
            End If
        End If

        Dim att As IMFAttributes = Nothing
        If m_Codec.GetAttributes(att) = 0 Then
            Dim lowLatency As Integer = 1
            ' Low latency is requested on every transform; the result is only logged, so
            ' transforms without support still work.
            tt = att.SetUINT32(CODECAPI_AVLowLatencyMode, lowLatency)
            VCLogging.WriteInfo("Codec.LowLatency: " & tt)

            Dim isDX As Integer = 0
            tt = att.GetUINT32(MFAttributesClsid.MF_SA_D3D_AWARE, isDX)
            Dim isDX11 As Integer = 0
            att.GetUINT32(MF_SA_D3D11_AWARE, isDX11)
            ' A device manager is handed over only when the transform reports MF_SA_D3D_AWARE = 1
            ' or MF_SA_D3D11_AWARE = 1 and a device was given.
            If (isDX = 1 OrElse isDX11 = 1) AndAlso Not m_HWDevice Is Nothing Then
                ' A D3D9 device manager is tried first. If the transform rejects it, a D3D11To9
                ' converter is created and its device manager is offered instead, so output is
                ' converted back through m_D3DConvert in ReadFrame.
                If TypeOf (m_HWDevice) Is VCD3D9Device Then
                    Dim d3d As VCD3D9Device = m_HWDevice
                    tt = m_Codec.ProcessMessage(MFTMessageType.SetD3DManager, d3d.DeviceManager)
                    If tt = 0 Then
                        m_HW9 = True
                    Else
                        m_D3DConvert = New D3D11To9(m_HWDevice)
                        tt = m_Codec.ProcessMessage(MFTMessageType.SetD3DManager, m_D3DConvert.Device.DeviceManager)
                        If tt = 0 Then
                            m_HW9 = True
                        End If
                    End If
                ElseIf TypeOf (m_HWDevice) Is VCD3D11Device Then
                    Dim dx11 As VCD3D11Device = m_HWDevice
                    tt = m_Codec.ProcessMessage(MFTMessageType.SetD3DManager, dx11.DeviceManager)
                    If tt = 0 Then
                        m_HW11 = True
                    End If
                End If
            End If

            Marshal.ReleaseComObject(att)
        End If

        ' Set after construction; ConfigureOutputFramePool later reads it for pool and converter
        ' sizes.
        m_OutputSampleCount = DEFAULT_SAMPLE_COUNT
    End Sub

    ''' <summary>
    ''' Returns a nonzero value without a call when the transform has no ICodecAPI, so callers can
    ''' treat it like a failed HRESULT.
    ''' </summary>
    Public Function SetCodecAPIPropertyUINT32(prop As Guid, value As UInt32) As Integer
        If m_CodecAPI Is Nothing Then
            Return 1
        End If
        Return m_CodecAPI.SetValue(prop, value)
    End Function

    ''' <summary>
    ''' Only raises a flag; the key frame request is sent just before the next input sample in
    ''' WriteFrame.
    ''' </summary>
    Public Sub ForceKeyFrame()
        m_ForceKeyFrame = True
    End Sub

    Public ReadOnly Property Frames As MFFramePool
        Get
            Return m_InFrames
        End Get
    End Property

    Public Function CreateFrame(len As Integer) As MFFrame
        Return New MFFrame(len, Nothing)
    End Function

    ''' <summary>
    ''' Clears the buffer length so the transform writes from the start of a reused pool frame.
    ''' </summary>
    Private Function GetOutputFrame() As MFFrame
        If Not m_OutFrames Is Nothing Then
            Dim p As MFFrame = m_OutFrames.GetFrame
            p.GetBuffer(0).SetCurrentLength(0)
            Return p
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True with f set only when a sample was produced. Async transforms return False until
    ''' a have-output event has been counted. The output type is renegotiated on a stream change;
    ''' synchronous transforms then retry once.
    ''' </summary>
    Public Function ReadFrame(ByRef f As MFFrame) As Boolean
        If m_Async Then
            ReadAllEvents()
            If m_AsyncHasOutput = 0 Then
                Return False
            End If
        End If

        Dim obuf(0) As MediaFoundation.MFTOutputDataBuffer
        Dim status As ProcessOutputStatus = ProcessOutputStatus.None

        Dim pf = GetOutputFrame()
        If Not pf Is Nothing Then
            ' Converting to an IUnknown pointer adds a reference, which the Finally block
            ' releases.
            obuf(0).pSample = Marshal.GetIUnknownForObject(pf.Sample)
        End If

        Try
            Dim res = m_Codec.ProcessOutput(MFTProcessOutputFlags.None, 1, obuf, status)
            If res = CodecConstants.MF_E_TRANSFORM_STREAM_CHANGE Then
                'Buffers are invalid now - so we do not need them
                If Not pf Is Nothing Then
                    pf.Release()
                    Marshal.Release(obuf(0).pSample)
                    ' Clearing the pointer keeps the Finally block from releasing it a second
                    ' time.
                    obuf(0).pSample = Nothing
                End If

                'Configure another output type
                ConfigureOutputType()

                If m_Async Then
                    'We do not retry on Async MFTs because we will get new notifications through Async interface
                    CompleteAsyncOutput()
                    Return False
                End If

                status = ProcessOutputStatus.None
                obuf(0) = Nothing
                pf = GetOutputFrame()
                If Not pf Is Nothing Then
                    obuf(0).pSample = Marshal.GetIUnknownForObject(pf.Sample)
                End If
                res = m_Codec.ProcessOutput(MFTProcessOutputFlags.None, 1, obuf, status)
            End If
            If res = 0 Then
                ' Without a pool, the transform returned its own sample, so it is wrapped by the
                ' active hardware mode: converted D3D9 to D3D11, D3D9 as is, D3D11, or system
                ' memory.
                If pf Is Nothing Then
                    Dim smp As IMFSample = Marshal.GetObjectForIUnknown(obuf(0).pSample)
                    If m_HW9 Then
                        If Not m_D3DConvert Is Nothing Then
                            'We convert to D3D11 first
                            pf = m_D3DConvert.ConvertFrame(New MFD3D11Frame(smp, m_OutFormat))
                        Else
                            'We can use D3D9 outputs in decoder as is DONOTADDREF since it originates in unmanaged MFT
                            pf = New MFD3D9Frame(smp, m_OutFormat)
                        End If
                    ElseIf m_HW11 Then
                        pf = New MFD3D11Frame(smp, m_OutFormat)
                    Else
                        pf = New MFFrame(smp, m_OutFormat)
                    End If
                End If
                If Not m_InFrames Is Nothing Then
                    ' Tells the input pool that the frame with this timestamp has come out, so the
                    ' pool can release it.
                    m_InFrames.ReleaseTimestamp(pf.Timestamp)
                End If
                f = pf
                CompleteAsyncOutput()
                Return True
            Else
                If Not pf Is Nothing Then
                    pf.Release()
                End If
                ' Needing more input and a second stream change both end with False; any other
                ' failure throws with the hex code.
                If res <> CodecConstants.MF_E_TRANSFORM_NEED_MORE_INPUT AndAlso
                    res <> CodecConstants.MF_E_TRANSFORM_STREAM_CHANGE Then
                    '
                    'We can get zero samples for some weird reason - like when we resume playback or seek 
                    Throw New VCException("Could not read output: " & Hex(res))
                End If
            End If
        Finally
            If obuf(0).pSample <> IntPtr.Zero Then
                Marshal.Release(obuf(0).pSample)
            End If
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Consumes one counted have-output event per delivered sample or async stream change.
    ''' </summary>
    Private Sub CompleteAsyncOutput()
        If Me.m_Async Then
            System.Threading.Interlocked.Decrement(m_AsyncHasOutput)
        End If
    End Sub

    ''' <summary>
    ''' Returns False without sending anything when an async transform has no pending need-input
    ''' event, or when the transform refuses the sample; the caller should then read output first.
    ''' </summary>
    Public Function WriteFrame(v As MFFrame) As Boolean
        If m_Async Then
            ReadAllEvents()
            If m_AsyncNeedInput = 0 Then
                Return False
            End If
        End If
        Dim fres As Integer = 0
        If m_ForceKeyFrame Then
            m_ForceKeyFrame = False
            fres = SetCodecAPIPropertyUINT32(CODECAPI_AVEncVideoForceKeyFrame, 1)
            VCLogging.WriteInfo("Encoder.ForceKeyFrame: " & v.Timestamp & " (" & fres & ")")
        End If

        ' Pooled frames get an extra reference while the transform holds the sample, and it is
        ' dropped again if the transform refuses it.
        If Not v.Pool Is Nothing Then v.AddRef()
        fres = m_Codec.ProcessInput(m_InputID, v.Sample, 0)
        If fres = 0 Then
            If m_Async Then
                System.Threading.Interlocked.Decrement(m_AsyncNeedInput)
            End If
            Return True
        Else
            If Not v.Pool Is Nothing Then
                v.Release()
            End If
            '
            'MF_E_NOTACCEPTING - need to read frames
            Return False
        End If
    End Function

    ''' <summary>
    ''' Drains every queued event until GetNextEvent returns 0; events other than have-output and
    ''' need-input are dropped.
    ''' </summary>
    Private Sub ReadAllEvents()
        If Not m_Events Is Nothing Then
            Do
                Dim evt As MediaEventType = m_Events.GetNextEvent
                If evt = 0 Then
                    Exit Do
                End If
                If evt = MediaEventType.METransformHaveOutput Then
                    System.Threading.Interlocked.Increment(m_AsyncHasOutput)
                ElseIf evt = MediaEventType.METransformNeedInput Then
                    System.Threading.Interlocked.Increment(m_AsyncNeedInput)
                End If
            Loop
        End If
    End Sub

    Private Function CanAcceptInput() As Boolean
        Dim status As MFTInputStatusFlags = MFTInputStatusFlags.None
        Dim res = m_Codec.GetInputStatus(m_InputID, status)
        If res <> 0 Then
            Throw New VCException("Failed to check MFT input status: " & res)
        End If

        ' Exact comparison, so any extra flag bit makes this False.
        Return status = MFTInputStatusFlags.AcceptData
    End Function

    Private Function HasOutput() As Boolean
        Dim status As MFTOutputStatusFlags = MFTOutputStatusFlags.None
        Dim res = m_Codec.GetOutputStatus(status)
        If res <> 0 Then
            Throw New VCException("Failed to check MFT output status: " & res)
        End If
        Return status = MFTOutputStatusFlags.SampleReady
    End Function

    Private Function IsAsync() As Boolean
        Return m_Async
    End Function

    'Zero means the MFT is Async and it was unlocked by this call
    Private Function UnlockAsyncMFT(ByVal pMFT As IMFTransform) As Integer
        Dim pAttributes As IMFAttributes = Nothing
        UnlockAsyncMFT = pMFT.GetAttributes(pAttributes)

        If UnlockAsyncMFT = 0 Then
            Dim unLock As UInt32 = 0

            UnlockAsyncMFT = pAttributes.GetUINT32(MFAttributesClsid.MF_TRANSFORM_ASYNC, unLock)
            If UnlockAsyncMFT = 0 And unLock Then
                UnlockAsyncMFT = pAttributes.SetUINT32(MFAttributesClsid.MF_TRANSFORM_ASYNC_UNLOCK, 1)
            Else
                UnlockAsyncMFT = -1
            End If

            Marshal.ReleaseComObject(pAttributes)
        End If
    End Function

    Public Const DEFAULT_SAMPLE_COUNT As Integer = 5

    ''' <summary>
    ''' Chosen in the constructor according to which device manager the transform accepted; they
    ''' decide the output format and frame wrapping.
    ''' </summary>
    Private m_HW9 As Boolean
    Private m_HW11 As Boolean
    ''' <summary>
    ''' Created only when the transform rejects the given D3D9 device manager;
    ''' ConfigureOutputFramePool configures it and disposal releases it.
    ''' </summary>
    Private m_D3DConvert As D3D11To9
    Private m_OutputSampleCount As Integer
    Private m_CodecAPI As ICodecAPI = Nothing
    ''' <summary>
    ''' One-shot flag cleared by the next WriteFrame.
    ''' </summary>
    Private m_ForceKeyFrame As Boolean = False

End Class
