Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then


''' <summary>
''' Built only when __MonoCS__ is undefined. Members fill vtable slots in declaration order, so
''' their order and the GUID must stay as in the native interface.
''' </summary>
<ComImport(), Guid("9C88499F-F601-4021-B80B-032E4EB41C35"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDisplayModeIterator
    ''' <summary>
    ''' Success codes other than S_OK do not throw, so check the returned mode for Nothing
    ''' before using it.
    ''' </summary>
    Sub [Next](<Out(), MarshalAs(UnmanagedType.Interface)> ByRef deckLinkDisplayMode As DeckLinkAPI.IDeckLinkDisplayMode)
End Interface

<ComImport(), Guid("AF0CD6D5-8376-435E-8433-54F9DD530AC3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDisplayMode_v7_1
    ' Get the name of the mode, or the empty string if no description is available
    Sub GetName(<Out, MarshalAs(UnmanagedType.BStr)> ByRef name As String)

    ' Get the BMDDisplayMode represented by this object
    <PreserveSig()> _
    Function GetDisplayMode() As _BMDDisplayMode
    ' Get the width of this display mode in pixels
    <PreserveSig()> _
    Function GetWidth() As Integer
    ' Get the height of this display mode in pixels
    <PreserveSig()> _
    Function GetHeight() As Integer

    ' Indicates the duration of a single frame
    Sub GetFrameRate(<Out> ByRef frameDuration As Long, <Out> ByRef timeScale As Long)
End Interface

<ComImport(), Guid("DD04E5EC-7415-42AB-AE4A-E80C4DFC044A"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInputCallback
    ' These functions may be called on any thread by the DeckLink driver or display
    <PreserveSig()> _
    Function VideoInputFormatChanged(<[In]()> ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal newDisplayMode As IDeckLinkDisplayMode, <[In]()> ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags) As Integer
    ''' <summary>
    ''' PreserveSig makes the handler's Integer go back to the driver as the HRESULT, with 0
    ''' meaning S_OK, instead of the runtime producing it.
    ''' </summary>
    <PreserveSig()> _
    Function VideoInputFrameArrived(<[In](), MarshalAs(UnmanagedType.[Interface])> ByVal videoFrame As IDeckLinkVideoInputFrame, <[In](), MarshalAs(UnmanagedType.[Interface])> ByVal audioPacket As IDeckLinkAudioInputPacket) As Integer
End Interface

#End If
