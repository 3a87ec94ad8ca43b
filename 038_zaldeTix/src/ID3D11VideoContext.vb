' Exposes the Direct3D 11 video context as a COM import so managed code can drive a video
' processor. Each member is bound to a vtable slot by its declaration order, after the three
' IUnknown slots, so the parameterless entries keep the methods that are called at their native
' positions. The members with parameters set the output color space and per-stream color spaces,
' then run VideoProcessorBlt, which reads the input streams and writes one frame into an output
' view. The color spaces set beforehand govern the conversion that the blit performs.
Imports System.Runtime.InteropServices

<ComImport, Guid("61F21C45-3C0E-4a74-9CEA-67100D9AD5E4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11VideoContext
    ''' <summary>
    ''' Slot 3. GetDevice and the three private-data entries precede the decoder entries, so any
    ''' change above a called method moves that call onto a different native function.
    ''' </summary>
    <PreserveSig>
    Sub GetDevice(ByRef ppDevice As IntPtr)

    <PreserveSig>
    Function GetPrivateData() As Integer

    <PreserveSig>
    Function SetPrivateData() As Integer

    <PreserveSig>
    Function SetPrivateDataInterface() As Integer

    <PreserveSig>
    Function GetDecoderBuffer() As Integer

    <PreserveSig>
    Function ReleaseDecoderBuffer() As Integer

    <PreserveSig>
    Function DecoderBeginFrame() As Integer

    <PreserveSig>
    Function DecoderEndFrame() As Integer

    <PreserveSig>
    Function SubmitDecoderBuffers() As Integer

    <PreserveSig>
    Function DecoderExtension() As Integer

    <PreserveSig>
    Function VideoProcessorSetOutputTargetRect() As Integer

    <PreserveSig>
    Function VideoProcessorSetOutputBackgroundColor() As Integer
    ''' <summary>
    ''' Slot 15: GetDevice is 3, private data takes 4 to 6, the six decoder entries take 7 to 12,
    ''' and the output target rect and background color take 13 and 14. The color-space structure is
    ''' passed by reference, so the native side receives a pointer to it.
    ''' </summary>
    <PreserveSig>
    Sub VideoProcessorSetOutputColorSpace(pVideoProcessor As ID3D11VideoProcessor, ByRef pColorSpace As D3D11_VIDEO_PROCESSOR_COLOR_SPACE)
    <PreserveSig>
    Function VideoProcessorSetOutputAlphaFillMode() As Integer

    <PreserveSig>
    Function VideoProcessorSetOutputConstriction() As Integer

    <PreserveSig>
    Function VideoProcessorSetOutputStereoMode() As Integer

    <PreserveSig>
    Function VideoProcessorSetOutputExtension() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputTargetRect() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputBackgroundColor() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputColorSpace() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputAlphaFillMode() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputConstriction() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputStereoMode() As Integer

    <PreserveSig>
    Function VideoProcessorGetOutputExtension() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamFrameFormat() As Integer

    ''' <summary>
    ''' Slot 28, after the seven output setters and seven output getters. StreamIndex selects which
    ''' input stream the color space applies to, matching a position in the stream array later
    ''' passed to VideoProcessorBlt.
    ''' </summary>
    <PreserveSig>
    Sub VideoProcessorSetStreamColorSpace(pVideoProcess As ID3D11VideoProcessor, StreamIndex As UInteger, ByRef pColorSpace As D3D11_VIDEO_PROCESSOR_COLOR_SPACE)

    <PreserveSig>
    Function VideoProcessorSetStreamOutputRate() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamSourceRect() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamDestRect() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamAlpha() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamPalette() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamPixelAspectRatio() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamLumaKey() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamStereoFormat() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamAutoProcessingMode() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamFilter() As Integer

    <PreserveSig>
    Function VideoProcessorSetStreamExtension() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamFrameFormat() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamColorSpace() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamOutputRate() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamSourceRect() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamDestRect() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamAlpha() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamPalette() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamPixelAspectRatio() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamLumaKey() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamStereoFormat() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamAutoProcessingMode() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamFilter() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamExtension() As Integer
    ''' <summary>
    ''' Slot 53, after thirteen stream setters in slots 27 to 39 and thirteen stream getters in
    ''' slots 40 to 52. LPArray marshalling passes pStreams as a pointer to its first element with
    ''' no length, so streamCount is the only count the native side sees and must not exceed the
    ''' array length. outputFrame is the index of the frame being produced, and PreserveSig returns
    ''' the HRESULT as an Integer rather than throwing.
    ''' </summary>
    <PreserveSig>
    Function VideoProcessorBlt(pVideoProcessor As ID3D11VideoProcessor, pView As ID3D11VideoProcessorOutputView, outputFrame As UInteger, streamCount As UInteger, <MarshalAs(UnmanagedType.LPArray)> pStreams() As D3D11_VIDEO_PROCESSOR_STREAM) As Integer
    <PreserveSig>
    Function NegotiateCryptoSessionKeyExchange() As Integer

    <PreserveSig>
    Function EncryptionBlt() As Integer

    <PreserveSig>
    Function DecryptionBlt() As Integer

    <PreserveSig>
    Function StartSessionKeyRefresh() As Integer

    <PreserveSig>
    Function FinishSessionKeyRefresh() As Integer

    <PreserveSig>
    Function GetEncryptionBltKey() As Integer

    <PreserveSig>
    Function NegotiateAuthenticatedChannelKeyExchange() As Integer

    <PreserveSig>
    Function QueryAuthenticatedChannel() As Integer

    <PreserveSig>
    Function ConfigureAuthenticatedChannel() As Integer

    ''' <summary>
    ''' Entries after VideoProcessorBlt can be appended or removed without moving the slot of any
    ''' method above them, unlike entries placed before it.
    ''' </summary>
    <PreserveSig>
    Function VideoProcessorSetStreamRotation() As Integer

    <PreserveSig>
    Function VideoProcessorGetStreamRotation() As Integer
End Interface
