Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then
''' <summary>
''' Set3DPreviewFormat holds the last vtable slot, so any added member must come after it.
''' </summary>
<ComImport(), Guid("504E2209-CAC7-4C1A-9FB4-C5BB6274D22F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkGLScreenPreviewHelper
    ' Initialize GL state (do not call if host application is using GL3.2 Core Profile)
    Sub InitializeGL()
    ' Call the following three methods upon corresponding GL commands
    Sub PaintGL()
    Sub SetFrame(<[In], MarshalAs(UnmanagedType.[Interface])> ByVal theFrame As DeckLinkAPI.IDeckLinkVideoFrame)
    ' This method is only relevant for machines with GPUs which support 3D output
    Sub Set3DPreviewFormat(<[In]> ByVal previewFormat As _BMD3DPreviewFormat)
End Interface

''' <summary>
''' Same as IDeckLinkInput but without SetVideoInputFrameMemoryAllocator, so every method after
''' GetAvailableVideoFrameCount sits one vtable slot earlier. Use the type whose GUID was
''' queried.
''' </summary>
<ComImport(), Guid("6D40EF78-28B9-4E21-990D-95BB7750A04F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput_v9_2
    ' Video input
    Sub DoesSupportVideoMode(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDVideoInputFlags, <Out> ByRef result As _BMDDisplayModeSupport, <Out(), MarshalAs(UnmanagedType.[Interface])> ByRef resultDisplayMode As IDeckLinkDisplayMode)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator)
    Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal previewCallback As IDeckLinkScreenPreviewCallback)
    Sub EnableVideoInput(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDVideoInputFlags)
    Sub DisableVideoInput()
    Sub GetAvailableVideoFrameCount(<Out()> ByRef availableFrameCount As UInteger)

    ' Audio input
    Sub EnableAudioInput(<[In]> ByVal sampleRate As _BMDAudioSampleRate, <[In]> ByVal sampleType As _BMDAudioSampleType, <[In]> ByVal channelCount As UInteger)
    Sub DisableAudioInput()
    ''' <summary>
    ''' Counts are in sample frames, which hold one sample per enabled channel.
    ''' </summary>
    Sub GetAvailableAudioSampleFrameCount(<Out()> ByRef availableSampleFrameCount As UInteger)

    ' Start/pause/stop the incoming stream (audio and video)
    Sub StartStreams()
    ''' <summary>
    ''' Stop streams before calling SetCallback, because SetCallback fails while streams are
    ''' active.
    ''' </summary>
    Sub StopStreams()
    Sub PauseStreams()
    Sub FlushStreams()

    ' Set this object to callback when input format changes or frames arrive. Set to NULL to stop callbacks. SetCallback() will fail while stream is active.
    Sub SetCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkInputCallback)
    ' Capture Hardware Reference Clock
    Sub GetHardwareReferenceClock(<[In]> ByVal desiredTimeScale As Long, <Out()> ByRef hardwareTime As Long, <Out()> ByRef timeInFrame As Long, <Out()> ByRef ticksPerFrame As Long)
End Interface

#End If
