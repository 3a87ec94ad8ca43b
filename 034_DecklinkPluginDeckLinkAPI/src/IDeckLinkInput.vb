Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then
''' <summary>
''' SetVideoInputFrameMemoryAllocator takes the slot after GetAvailableVideoFrameCount and
''' shifts every later method relative to IDeckLinkInput_v9_2, so the two declarations cannot
''' stand in for each other on one object.
''' </summary>
<ComImportAttribute(), GuidAttribute("AF22762B-DFAC-4846-AA79-FA8883560995"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput
    ' Video input
    Sub DoesSupportVideoMode(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDVideoInputFlags, <Out> ByRef result As _BMDDisplayModeSupport, <Out(), MarshalAs(UnmanagedType.[Interface])> ByRef resultDisplayMode As IDeckLinkDisplayMode)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator)
    Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal previewCallback As IDeckLinkScreenPreviewCallback)
    Sub EnableVideoInput(<[In]> ByVal displayMode As _BMDDisplayMode, <[In]> ByVal pixelFormat As _BMDPixelFormat, <[In]> ByVal flags As _BMDVideoInputFlags)
    Sub DisableVideoInput()
    Sub GetAvailableVideoFrameCount(<Out()> ByRef availableFrameCount As UInteger)
    ' Allow the application to supply memory allocator for input stream. If an allocator is not provided, DeckLink API will fallback to an internal allocator.
    Sub SetVideoInputFrameMemoryAllocator(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal theAllocator As IDeckLinkMemoryAllocator)

    ' Audio input
    Sub EnableAudioInput(<[In]> ByVal sampleRate As _BMDAudioSampleRate, <[In]> ByVal sampleType As _BMDAudioSampleType, <[In]> ByVal channelCount As UInteger)
    Sub DisableAudioInput()
    Sub GetAvailableAudioSampleFrameCount(<Out()> ByRef availableSampleFrameCount As UInteger)

    ' Start/pause/stop the incoming stream (audio and video)
    Sub StartStreams()
    ''' <summary>
    ''' Stop before calling SetCallback, which fails while streams run. As this is not
    ''' PreserveSig, that failure surfaces as a COMException.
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
