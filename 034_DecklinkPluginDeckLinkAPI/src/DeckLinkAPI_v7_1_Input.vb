Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then
''' <summary>
''' Oldest callback, with frame arrival only and no format-change notice. Because it is a Sub,
''' an exception thrown by the managed handler reaches the driver as a failure HRESULT rather
''' than propagating.
''' </summary>
<ComImport(), Guid("7F94F328-5ED4-4E9F-9729-76A86BDC99CC"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInputCallback_v7_1
    ' This function may be called on any thread by the DeckLink driver or display
    Sub VideoInputFrameArrived(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal videoFrame As IDeckLinkVideoInputFrame_v7_1, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal audioPacket As IDeckLinkAudioInputPacket_v7_1)
End Interface

''' <summary>
''' Driver threads call this, so handlers must not touch Windows Forms controls directly and
''' should marshal to the UI thread with Control.Invoke or BeginInvoke.
''' </summary>
<ComImport(), Guid("FD6F311D-4D00-444B-9ED4-1F25B5730AD0"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInputCallback_v7_3

    ' These functions may be called on any thread by the DeckLink driver or display
    Sub VideoInputFormatChanged(<[In]()> ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal newDisplayMode As IDeckLinkDisplayMode_v7_6, <[In]()> ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags)
    ''' <summary>
    ''' Takes the current IDeckLinkAudioInputPacket but a v7_3 video frame, and both must match
    ''' the native parameter types and order.
    ''' </summary>
    Sub VideoInputFrameArrived(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal videoFrame As IDeckLinkVideoInputFrame_v7_3, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal audioPacket As IDeckLinkAudioInputPacket)
End Interface

''' <summary>
''' Same members as the v7_3 callback but with v7_6 types. IDeckLinkInput_v7_6.SetCallback
''' passes this interface, so a handler for that input must implement this one and not the v7_3
''' one.
''' </summary>
<ComImport(), Guid("31D28EE7-88B6-4CB1-897A-CDBF79A26414"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInputCallback_v7_6
    ''' <summary>
    ''' Declared before VideoInputFrameArrived to keep the native slot order.
    ''' </summary>
    Sub VideoInputFormatChanged(<[In]()> ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal newDisplayMode As IDeckLinkDisplayMode_v7_6, <[In]> ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags)
    ' These functions may be called on any thread by the DeckLink driver or display
    Sub VideoInputFrameArrived(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal videoFrame As IDeckLinkVideoInputFrame_v7_6, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal audioPacket As IDeckLinkAudioInputPacket)

End Interface

''' <summary>
''' Audio is pulled with ReadAudioSamples, and this version has no FlushStreams or
''' GetHardwareReferenceClock.
''' </summary>
<ComImport(), Guid("2B54EDEF-5B32-429F-BA11-BB990596EACD"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput_v7_1
    ' Video input
    Sub DoesSupportVideoMode(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, <Out> ByRef result As _BMDDisplayModeSupport)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator_v7_1)
    Sub EnableVideoInput(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, ByVal flags As _BMDVideoInputFlags)
    Sub DisableVideoInput()

    ' Audio input
    Sub EnableAudioInput(ByVal sampleRate As _BMDAudioSampleRate, ByVal sampleType As _BMDAudioSampleType, ByVal channelCount As UInteger)
    Sub DisableAudioInput()
    ''' <summary>
    ''' buffer must hold sampleFrameCount frames for every enabled channel. With 2 channels of
    ''' 16-bit samples, 1600 frames need 6400 bytes.
    ''' </summary>
    Sub ReadAudioSamples(ByVal buffer As IntPtr, ByVal sampleFrameCount As UInteger, <Out()> ByRef sampleFramesRead As UInteger, <Out()> ByRef audioPacketTime As Long, ByVal timeScale As Long)
    Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleCount As UInteger)

    ' Start/pause/stop the incoming stream (audio and video)
    Sub StartStreams()
    Sub StopStreams()
    Sub PauseStreams()

    ' Set this object to callback when frames arrive. Set to NULL to stop callbacks.
    Sub SetCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkInputCallback_v7_1)
End Interface

''' <summary>
''' First version with FlushStreams and a format-change callback. SetCallback takes
''' IDeckLinkInputCallback_v7_3.
''' </summary>
<ComImport(), Guid("4973F012-9925-458C-871C-18774CDBBECB"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput_v7_3
    ' Video input
    Sub DoesSupportVideoMode(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, <Out> ByRef result As _BMDDisplayModeSupport)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator_v7_6)
    Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal previewCallback As IDeckLinkScreenPreviewCallback)
    Sub EnableVideoInput(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, ByVal flags As _BMDVideoInputFlags)
    Sub DisableVideoInput()
    Sub GetAvailableVideoFrameCount(<Out()> ByRef availableFrameCount As UInteger)

    ' Audio input
    Sub EnableAudioInput(ByVal sampleRate As _BMDAudioSampleRate, ByVal sampleType As _BMDAudioSampleType, ByVal channelCount As UInteger)
    Sub DisableAudioInput()
    Sub GetAvailableAudioSampleFrameCount(<Out()> ByRef availableSampleFrameCount As UInteger)

    ' Start/pause/stop the incoming stream (audio and video)
    Sub StartStreams()
    Sub StopStreams()
    Sub PauseStreams()
    Sub FlushStreams()

    ' Set this object to callback when input format changes or frames arrive. Set to NULL to stop callbacks.
    Sub SetCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkInputCallback_v7_3)
End Interface

''' <summary>
''' Keeps the v7_3 slot order and adds GetHardwareReferenceClock at the end. The preview
''' callback uses the v7_6 type.
''' </summary>
<ComImport(), Guid("300C135A-9F43-48E2-9906-6D7911D93CF1"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput_v7_6
    ' Video input
    Sub DoesSupportVideoMode(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, <Out> ByRef result As _BMDDisplayModeSupport)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator_v7_6)
    Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal previewCallback As IDeckLinkScreenPreviewCallback_v7_6)
    Sub EnableVideoInput(ByVal displayMode As _BMDDisplayMode, ByVal pixelFormat As _BMDPixelFormat, ByVal flags As _BMDVideoInputFlags)
    Sub DisableVideoInput()
    Sub GetAvailableVideoFrameCount(<Out()> ByRef availableFrameCount As UInteger)

    ' Audio input
    Sub EnableAudioInput(ByVal sampleRate As _BMDAudioSampleRate, ByVal sampleType As _BMDAudioSampleType, ByVal channelCount As UInteger)
    Sub DisableAudioInput()
    Sub GetAvailableAudioSampleFrameCount(<Out()> ByRef availableSampleFrameCount As UInteger)

    ' Start/pause/stop the incoming stream (audio and video)
    Sub StartStreams()
    Sub StopStreams()
    Sub PauseStreams()
    Sub FlushStreams()

    ' Set/Clear this object to callback when input format changes or frames arrive. Set to NULL to stop callbacks. SetCallback() will fail while
    ' stream is active.
    Sub SetCallback(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkInputCallback_v7_6)
    ' Capture HW Reference Clock
    Sub GetHardwareReferenceClock(ByVal desiredTimeScale As Long, <Out()> ByRef hardwareTime As Long, <Out()> ByRef timeInFrame As Long, <Out()> ByRef ticksPerFrame As Long)
End Interface

#End If
