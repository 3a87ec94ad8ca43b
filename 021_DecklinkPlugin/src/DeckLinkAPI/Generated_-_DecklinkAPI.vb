' Declares managed views of native COM interfaces for capture devices, deck control, display
' modes, keying, frame memory and notifications, so .NET code can call the native library through
' runtime callable wrappers and the library can call back into managed objects. Each interface is
' ComImport with an IUnknown base, so each member is bound to a native vtable slot only by its
' position in the declaration. Adding, removing or reordering a member shifts every later slot and
' sends calls to the wrong native function. Members declared as Sub without PreserveSig turn a
' failing native HRESULT into an exception, while PreserveSig functions return the native value
' unchanged. The callback interfaces are implemented by managed classes and passed to SetCallback,
' InstallDeviceNotifications or Subscribe, after which the native side calls into them.
Namespace DeckLinkAPI

''' <summary>
''' Drives a tape deck. Open takes a time scale, a time value and a BOOL drop-frame flag, and every
''' BOOL here crosses as Int32, so 0 means false and any other value means true. Most transport
''' calls report failure in two layers: a failing HRESULT raises an exception, while a deck-level
''' problem comes back in the [error] out parameter, so callers must check both. BMDTimecodeBCD
''' values travel as a plain UInt32. SendCommand receives only a ByRef Byte, so the caller passes
''' the first element of an input array at least inBufferSize long and an output array whose length
''' is given in outBufferSize. outDataSize then reports the number of bytes written.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("8E1C3ACE-19C7-4E00-8B92-D80431D958BE")> _
Public Interface IDeckLinkDeckControl

    '  HRESULT Open ([in] BMDTimeScale timeScale, [in] BMDTimeValue timeValue, [in] BOOL timecodeIsDropFrame, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Open(<Runtime.InteropServices.[In]()> ByVal timeScale As Int64, _
                     <Runtime.InteropServices.[In]()> ByVal timeValue As Int64, _
                     <Runtime.InteropServices.[In]()> ByVal timecodeIsDropFrame As Int32, _
                      <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Close ([in] BOOL standbyOn);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Close(<Runtime.InteropServices.[In]()> ByVal standbyOn As Int32)

    '  HRESULT GetCurrentState ([out] BMDDeckControlMode *mode, [out] BMDDeckControlVTRControlState *vtrControlState, [out] BMDDeckControlStatusFlags *flags);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetCurrentState(<Runtime.InteropServices.Out()> ByRef mode As _BMDDeckControlMode, <Runtime.InteropServices.Out()> ByRef vtrControlState As _BMDDeckControlVTRControlState, <Runtime.InteropServices.Out()> ByRef flags As _BMDDeckControlStatusFlags)

    '  HRESULT SetStandby ([in] BOOL standbyOn);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetStandby(<Runtime.InteropServices.[In]()> ByVal standbyOn As Int32)

    '  HRESULT SendCommand ([in] const uint8_t *inBuffer, [in] uint32_t inBufferSize, /* out][size_is(outBufferSize)] */ uint8_t *outBuffer, [out] uint32_t *outDataSize, [in] uint32_t outBufferSize, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SendCommand(<Runtime.InteropServices.[In]()> ByRef inBuffer As Byte, _
                    <Runtime.InteropServices.[In]()> ByVal inBufferSize As UInt32, _
                     <Runtime.InteropServices.Out()> ByRef outBuffer As Byte, _
                     <Runtime.InteropServices.Out()> ByRef outDataSize As UInt32, _
                     <Runtime.InteropServices.[In]()> ByVal outBufferSize As UInt32, _
                     <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Play ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Play(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Stop ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub [Stop](<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT TogglePlayStop ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub TogglePlayStop(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Eject ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Eject(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT GoToTimecode ([in] BMDTimecodeBCD timecode, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GoToTimecode(<Runtime.InteropServices.[In]()> ByVal timecode As UInt32, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT FastForward ([in] BOOL viewTape, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub FastForward(<Runtime.InteropServices.[In]()> ByVal viewTape As Int32, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Rewind ([in] BOOL viewTape, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Rewind(<Runtime.InteropServices.[In]()> ByVal viewTape As Int32, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT StepForward ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StepForward(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT StepBack ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StepBack(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Jog ([in] double rate, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Jog(<Runtime.InteropServices.[In]()> ByVal rate As Double, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Shuttle ([in] double rate, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Shuttle(<Runtime.InteropServices.[In]()> ByVal rate As Double, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT GetTimecodeString ([out] BSTR *currentTimeCode, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetTimecodeString(<Runtime.InteropServices.Out(), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> ByRef currentTimecode As String, _
   <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT GetTimecode ([out] IDeckLinkTimecode **currentTimecode, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetTimecode(<Runtime.InteropServices.Out(), _
  Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef currentTimecode As IDeckLinkTimecode, _
  <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT GetTimecodeBCD ([out] BMDTimecodeBCD *currentTimecode, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetTimecodeBCD(<Runtime.InteropServices.Out()> ByRef currentTimecode As UInt32, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT SetPreroll ([in] uint32_t prerollSeconds);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetPreroll(<Runtime.InteropServices.[In]()> ByVal prerollSeconds As UInt32)

    '  HRESULT GetPreroll ([out] uint32_t *prerollSeconds);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetPreroll(<Runtime.InteropServices.Out()> ByRef prerollSeconds As UInt32)

    '  HRESULT SetExportOffset ([in] int32_t exportOffsetFields);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetExportOffset(<Runtime.InteropServices.[In]()> ByVal exportOffsetFields As Int32)

    '  HRESULT GetExportOffset ([out] int32_t *exportOffsetFields);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetExportOffset(<Runtime.InteropServices.Out()> ByRef exportOffsetFields As Int32)

    '  HRESULT GetManualExportOffset ([out] int32_t *deckManualExportOffsetFields);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetManualExportOffset(<Runtime.InteropServices.Out()> ByRef deckManualExportOffsetFields As Int32)

    '  HRESULT SetCaptureOffset ([in] int32_t captureOffsetFields);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetCaptureOffset(<Runtime.InteropServices.[In]()> ByVal captureOffsetFields As Int32)

    '  HRESULT GetCaptureOffset ([out] int32_t *captureOffsetFields);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetCaptureOffset(<Runtime.InteropServices.Out()> ByRef captureOffsetFields As Int32)

    '  HRESULT StartExport ([in] BMDTimecodeBCD inTimecode, [in] BMDTimecodeBCD outTimecode, [in] BMDDeckControlExportModeOpsFlags exportModeOps, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StartExport(<Runtime.InteropServices.[In]()> ByVal inTimecode As UInt32, _
                    <Runtime.InteropServices.[In]()> ByVal outTimecode As UInt32, _
                    <Runtime.InteropServices.[In]()> ByVal exportModeOps As _BMDDeckControlExportModeOpsFlags, _
                    <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT StartCapture ([in] BOOL useVITC, [in] BMDTimecodeBCD inTimecode, [in] BMDTimecodeBCD outTimecode, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StartCapture(<Runtime.InteropServices.[In]()> ByVal useVITC As Int32, _
                     <Runtime.InteropServices.[In]()> ByVal inTimecode As UInt32, _
                     <Runtime.InteropServices.[In]()> ByVal outTimecode As UInt32, _
                      <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT GetDeviceID ([out] uint16_t *deviceId, [out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetDeviceID(<Runtime.InteropServices.Out()> ByRef deviceId As UInt16, <Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT Abort (void);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Abort()

    '  HRESULT CrashRecordStart ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub CrashRecordStart(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT CrashRecordStop ([out] BMDDeckControlError *error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub CrashRecordStop(<Runtime.InteropServices.Out()> ByRef [error] As _BMDDeckControlError)

    '  HRESULT SetCallback ([in] IDeckLinkDeckControlStatusCallback *callback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetCallback(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal [callback] As IDeckLinkDeckControlStatusCallback)

End Interface  'IDeckLinkDeckControl 

''' <summary>
''' Implemented in managed code and registered through IDeckLinkDeckControl.SetCallback, after which
''' the native side calls these members. None of them use PreserveSig, so a handler that returns
''' normally reports success. An exception that escapes a handler becomes a failing HRESULT for the
''' native caller and does not propagate into it. DeckControlStatusChanged passes a mask together
''' with the flags, and the native caller decides which bits that mask covers.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("53436FFB-B434-4906-BADC-AE3060FFE8EF"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDeckControlStatusCallback

    '  HRESULT TimecodeUpdate ([in] BMDTimecodeBCD currentTimecode);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub TimecodeUpdate(<Runtime.InteropServices.[In]()> ByVal currentTimecode As UInt32)

    '  HRESULT VTRControlStateChanged ([in] BMDDeckControlVTRControlState newState, [in] BMDDeckControlError error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub VTRControlStateChanged(<Runtime.InteropServices.[In]()> ByVal newState As _BMDDeckControlVTRControlState, <Runtime.InteropServices.[In]()> ByVal [error] As _BMDDeckControlError)

    '  HRESULT DeckControlEventReceived ([in] BMDDeckControlEvent event, [in] BMDDeckControlError error);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DeckControlEventReceived(<Runtime.InteropServices.[In]()> ByVal [event] As _BMDDeckControlEvent, <Runtime.InteropServices.[In]()> ByVal [error] As _BMDDeckControlError)

    '  HRESULT DeckControlStatusChanged ([in] BMDDeckControlStatusFlags flags, [in] uint32_t mask);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DeckControlStatusChanged(<Runtime.InteropServices.[In]()> ByVal flags As _BMDDeckControlStatusFlags, <Runtime.InteropServices.[In]()> ByVal mask As UInt32)

End Interface  'IDeckLinkDeckControlStatusCallback 

''' <summary>
''' Managed sink installed with IDeckLinkDiscovery.InstallDeviceNotifications. The native side calls
''' DeckLinkDeviceArrived and DeckLinkDeviceRemoved with the device concerned. Each device is
''' marshaled as a runtime callable wrapper that holds a native reference, so a handler that stores
''' the device keeps the native object alive until that wrapper is released or collected.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("4997053B-0ADF-4CC8-AC70-7A50C4BE728F"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDeviceNotificationCallback

    '  HRESULT DeckLinkDeviceArrived([in] IDeckLink* deckLinkDevice);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DeckLinkDeviceArrived(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal deckLinkDevice As IDeckLink)

    '  HRESULT DeckLinkDeviceRemoved([in] IDeckLink* deckLinkDevice);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DeckLinkDeviceRemoved(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal deckLinkDevice As IDeckLink)

End Interface  'IDeckLinkDeviceNotificationCallback 

''' <summary>
''' Entry point for device hot-plug notices. InstallDeviceNotifications hands a managed
''' IDeckLinkDeviceNotificationCallback to native code. While native code holds a reference to the
''' callback's COM callable wrapper, the managed object cannot be collected.
''' UninstallDeviceNotifications takes no argument and cannot name one callback among several, so
''' only the discovery object knows what was installed.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("CDBF631C-BC76-45FA-B44D-C55059BC6101"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDiscovery

    '  HRESULT InstallDeviceNotifications(IDeckLinkDeviceNotificationCallback* deviceNotificationCallback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub InstallDeviceNotifications(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal deviceNotificationCallback As IDeckLinkDeviceNotificationCallback)

    '  HRESULT UninstallDeviceNotifications();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub UninstallDeviceNotifications()

End Interface  'IDeckLinkDiscovery 

''' <summary>
''' Describes one video mode. GetName returns a BSTR, which the marshaler converts to a String and
''' frees. The PreserveSig functions return the native value directly with no HRESULT check, so they
''' never throw for native failures. GetFrameRate returns a frame duration and a time scale. The
''' frame rate is timeScale divided by frameDuration: for example, 30000 / 1001 ≈ 29.97 frames per
''' second. Do that division in floating point, because integer division of the same numbers gives
''' 29.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("3EB2C1AB-0A3D-4523-A3AD-F40D7FB14E78")> _
Public Interface IDeckLinkDisplayMode

    '  HRESULT GetName (/* out */ BSTR *name);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetName(<Runtime.InteropServices.Out(), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.BStr)> ByRef name As String)

    '  BMDDisplayMode GetDisplayMode ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Function GetDisplayMode() As _BMDDisplayMode

    '  LONG GetWidth ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Function GetWidth() As Int32

    '  LONG GetHeight ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Function GetHeight() As Int32

    '  HRESULT GetFrameRate (/* out */ BMDTimeValue *frameDuration, /* out */ BMDTimeScale *timeScale);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetFrameRate(<Runtime.InteropServices.Out()> ByRef frameDuration As Int64, <Runtime.InteropServices.Out()> ByRef timeScale As Int64)

    '  BMDFieldDominance GetFieldDominance ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Function GetFieldDominance() As _BMDFieldDominance

    '  BMDDisplayModeFlags GetFlags ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Function GetFlags() As _BMDDisplayModeFlags

End Interface  'IDeckLinkDisplayMode 

''' <summary>
''' Walks the display modes returned by IDeckLinkInput.GetDisplayModeIterator, one mode per Next
''' call. The HRESULT is not preserved, so every success code returns normally, whether it is zero
''' or not, and only failure codes throw. A loop therefore has to decide when to stop from the
''' reference placed in deckLinkDisplayMode, not from the call's result. Each returned mode is a
''' wrapper that holds a native reference until it is released or collected.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("9C88499F-F601-4021-B80B-032E4EB41C35")> _
Public Interface IDeckLinkDisplayModeIterator

    '  HRESULT Next (/* out */ IDeckLinkDisplayMode **deckLinkDisplayMode);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub [Next](<Runtime.InteropServices.Out(), _
 Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef deckLinkDisplayMode As IDeckLinkDisplayMode)

End Interface  'IDeckLinkDisplayModeIterator 

<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("504E2209-CAC7-4C1A-9FB4-C5BB6274D22F"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkGLScreenPreviewHelper

    '  HRESULT InitializeGL ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub InitializeGL()

    '  HRESULT PaintGL ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub PaintGL()

    '  HRESULT SetFrame ([in] IDeckLinkVideoFrame* theFrame);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetFrame(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal theFrame As IDeckLinkVideoFrame)

    '  HRESULT Set3DPreviewFormat ([in] BMD3DPreviewFormat previewFormat);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Set3DPreviewFormat(<Runtime.InteropServices.[In]()> ByVal previewFormat As _BMD3DPreviewFormat)

End Interface  'IDeckLinkGLScreenPreviewHelper 

''' <summary>
''' Controls capture on one device. EnableVideoInput and EnableAudioInput select the formats, and
''' StartStreams, StopStreams, PauseStreams and FlushStreams drive the stream. Captured data reaches
''' managed code through the IDeckLinkInputCallback given to SetCallback, whose
''' VideoInputFrameArrived receives a video frame and an audio packet. DoesSupportVideoMode reports
''' support in result and can also return a display mode object in resultDisplayMode.
''' GetHardwareReferenceClock gives all three outputs in desiredTimeScale units. For example, asking
''' for 1000 gives milliseconds, so in a 25 fps mode ticksPerFrame would be 40.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("AF22762B-DFAC-4846-AA79-FA8883560995"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInput

    '  HRESULT DoesSupportVideoMode ([in] BMDDisplayMode displayMode, [in] BMDPixelFormat pixelFormat, [in] BMDVideoInputFlags flags, [out] BMDDisplayModeSupport* result, [out] IDeckLinkDisplayMode** resultDisplayMode);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DoesSupportVideoMode(<Runtime.InteropServices.[In]()> ByVal displayMode As _BMDDisplayMode, _
                             <Runtime.InteropServices.[In]()> ByVal pixelFormat As _BMDPixelFormat, _
                             <Runtime.InteropServices.[In]()> ByVal flags As _BMDVideoInputFlags, _
                             <Runtime.InteropServices.Out()> ByRef result As _BMDDisplayModeSupport, _
                              <Runtime.InteropServices.Out(), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef resultDisplayMode As IDeckLinkDisplayMode)

    '  HRESULT GetDisplayModeIterator ([out] IDeckLinkDisplayModeIterator** iterator);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetDisplayModeIterator(<Runtime.InteropServices.Out(), _
  Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef iterator As IDeckLinkDisplayModeIterator)

    '  HRESULT SetScreenPreviewCallback ([in] IDeckLinkScreenPreviewCallback* previewCallback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetScreenPreviewCallback(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal previewCallback As IDeckLinkScreenPreviewCallback)

    '  HRESULT EnableVideoInput ([in] BMDDisplayMode displayMode, [in] BMDPixelFormat pixelFormat, [in] BMDVideoInputFlags flags);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub EnableVideoInput(<Runtime.InteropServices.[In]()> ByVal displayMode As _BMDDisplayMode, <Runtime.InteropServices.[In]()> ByVal pixelFormat As _BMDPixelFormat, <Runtime.InteropServices.[In]()> ByVal flags As _BMDVideoInputFlags)

    '  HRESULT DisableVideoInput ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DisableVideoInput()

    '  HRESULT GetAvailableVideoFrameCount ([out] uint32_t* availableFrameCount);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetAvailableVideoFrameCount(<Runtime.InteropServices.Out()> ByRef availableFrameCount As UInt32)

    '  HRESULT SetVideoInputFrameMemoryAllocator ([in] IDeckLinkMemoryAllocator* theAllocator);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetVideoInputFrameMemoryAllocator(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal theAllocator As IDeckLinkMemoryAllocator)

    '  HRESULT EnableAudioInput ([in] BMDAudioSampleRate sampleRate, [in] BMDAudioSampleType sampleType, [in] uint32_t channelCount);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub EnableAudioInput(<Runtime.InteropServices.[In]()> ByVal sampleRate As _BMDAudioSampleRate, <Runtime.InteropServices.[In]()> ByVal sampleType As _BMDAudioSampleType, <Runtime.InteropServices.[In]()> ByVal channelCount As UInt32)

    '  HRESULT DisableAudioInput ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub DisableAudioInput()

    '  HRESULT GetAvailableAudioSampleFrameCount ([out] uint32_t* availableSampleFrameCount);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetAvailableAudioSampleFrameCount(<Runtime.InteropServices.Out()> ByRef availableSampleFrameCount As UInt32)

    '  HRESULT StartStreams ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StartStreams()

    '  HRESULT StopStreams ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub StopStreams()

    '  HRESULT PauseStreams ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub PauseStreams()

    '  HRESULT FlushStreams ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub FlushStreams()

    '  HRESULT SetCallback ([in] IDeckLinkInputCallback* theCallback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetCallback(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkInputCallback)

    '  HRESULT GetHardwareReferenceClock ([in] BMDTimeScale desiredTimeScale, [out] BMDTimeValue* hardwareTime, [out] BMDTimeValue* timeInFrame, [out] BMDTimeValue* ticksPerFrame);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub GetHardwareReferenceClock(<Runtime.InteropServices.[In]()> ByVal desiredTimeScale As Int64, _
                                  <Runtime.InteropServices.Out()> ByRef hardwareTime As Int64, _
                                  <Runtime.InteropServices.Out()> ByRef timeInFrame As Int64, _
                                  <Runtime.InteropServices.Out()> ByRef ticksPerFrame As Int64)

End Interface  'IDeckLinkInput 

''' <summary>
''' Managed sink for capture events, registered with IDeckLinkInput.SetCallback. Unlike the other
''' callbacks here, both members use PreserveSig and return Integer, so the implementer returns the
''' HRESULT itself, with 0 (S_OK) meaning success. PreserveSigAttribute has the same effect as the
''' MethodImplOptions.PreserveSig flag used elsewhere in this namespace. The frame and the packet
''' arrive as runtime callable wrappers, and each keeps its native object referenced until it is
''' released or collected.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("DD04E5EC-7415-42AB-AE4A-E80C4DFC044A"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkInputCallback

    '  HRESULT VideoInputFormatChanged (/* in */ BMDVideoInputFormatChangedEvents notificationEvents, /* in */ IDeckLinkDisplayMode *newDisplayMode, /* in */ BMDDetectedVideoInputFormatFlags detectedSignalFlags);
    <System.Runtime.InteropServices.PreserveSig()> _
    Function VideoInputFormatChanged(<Runtime.InteropServices.[In]()> ByVal notificationEvents As _BMDVideoInputFormatChangedEvents, _
                                   <Runtime.InteropServices.[In](), _
Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal newDisplayMode As IDeckLinkDisplayMode, <Runtime.InteropServices.[In]()> ByVal detectedSignalFlags As _BMDDetectedVideoInputFormatFlags) As Integer

    '  HRESULT VideoInputFrameArrived (/* in */ IDeckLinkVideoInputFrame* videoFrame, /* in */ IDeckLinkAudioInputPacket* audioPacket);
    <System.Runtime.InteropServices.PreserveSig()> _
    Function VideoInputFrameArrived(<Runtime.InteropServices.[In](), _
 Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal videoFrame As IDeckLinkVideoInputFrame, _
                                   <Runtime.InteropServices.[In](), _
Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal audioPacket As IDeckLinkAudioInputPacket) As Integer

End Interface  'IDeckLinkInputCallback 

''' <summary>
''' Enumerates installed devices, one IDeckLink per Next call. As with the display-mode iterator,
''' success codes are not returned, so whether enumeration has finished must be judged from the
''' reference placed in deckLinkInstance, not from an exception.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("50FB36CD-3063-4B73-BDBB-958087F2D8BA")> _
Public Interface IDeckLinkIterator

    '  HRESULT Next (/* out */ IDeckLink **deckLinkInstance);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub [Next](<Runtime.InteropServices.Out(), _
 Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef deckLinkInstance As IDeckLink)

End Interface  'IDeckLinkIterator 

''' <summary>
''' Controls keying on a device. Enable takes its isExternal BOOL as Int32, where 0 means false and
''' any other value means true. SetLevel takes a Byte, which limits the level to 0 through 255.
''' RampUp and RampDown take a frame count as UInt32, so a negative count cannot be expressed.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("89AFCAF5-65F8-421E-98F7-96FE5F5BFBA3")> _
Public Interface IDeckLinkKeyer

    '  HRESULT Enable ([in] BOOL isExternal);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Enable(<Runtime.InteropServices.[In]()> ByVal isExternal As Int32)

    '  HRESULT SetLevel ([in] uint8_t level);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetLevel(<Runtime.InteropServices.[In]()> ByVal level As Byte)

    '  HRESULT RampUp ([in] uint32_t numberOfFrames);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub RampUp(<Runtime.InteropServices.[In]()> ByVal numberOfFrames As UInt32)

    '  HRESULT RampDown ([in] uint32_t numberOfFrames);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub RampDown(<Runtime.InteropServices.[In]()> ByVal numberOfFrames As UInt32)

    '  HRESULT Disable ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Disable()

End Interface  'IDeckLinkKeyer 

''' <summary>
''' Lets managed code supply the buffers for captured frames through
''' IDeckLinkInput.SetVideoInputFrameMemoryAllocator. Buffers cross as raw IntPtr values, which the
''' garbage collector does not track. An implementation must therefore hand out unmanaged or pinned
''' memory of at least bufferSize bytes that stays at a fixed address until ReleaseBuffer receives
''' the same pointer. Commit and Decommit take no arguments, so any pool they set up or tear down
''' lives in the implementing object.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("B36EB6E7-9D29-4AA8-92EF-843B87A289E8"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkMemoryAllocator

    '  HRESULT AllocateBuffer ([in] uint32_t bufferSize, [out] void** allocatedBuffer);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub AllocateBuffer(<Runtime.InteropServices.[In]()> ByVal bufferSize As UInt32, <Runtime.InteropServices.Out()> ByRef allocatedBuffer As IntPtr)

    '  HRESULT ReleaseBuffer ([in] void* buffer);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub ReleaseBuffer(<Runtime.InteropServices.[In]()> ByVal buffer As IntPtr)

    '  HRESULT Commit ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Commit()

    '  HRESULT Decommit ();
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Decommit()

End Interface  'IDeckLinkMemoryAllocator 

''' <summary>
''' A video frame whose flags, timecode and ancillary data can be set. .NET does not place a base
''' interface's members in the vtable of a ComImport interface that inherits it. The
''' IDeckLinkVideoFrame members are therefore declared again with Shadows before the new ones. They
''' must come first and follow the base interface's native order, or every setter below lands in the
''' wrong slot.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.Guid("69E2639F-40DA-4E19-B6F2-20ACE815C390"), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkMutableVideoFrame
    Inherits IDeckLinkVideoFrame

    ''' <summary>
    ''' Shadows the base member so it takes the first slot after IUnknown. PreserveSig returns the
    ''' width directly, with no HRESULT to check.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Function GetWidth() As Integer
    ''' <summary>
    ''' Height in rows, returned directly. Multiplied by GetRowBytes it gives the size of the memory
    ''' reached through GetBytes: for example, 1080 rows of 3840 bytes span 4,147,200 bytes.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Function GetHeight() As Integer
    ''' <summary>
    ''' Bytes per row. This can exceed width times bytes per pixel when rows are padded, so code
    ''' that addresses pixels must step from row to row by this value, not by the width.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Function GetRowBytes() As Integer
    ''' <summary>
    ''' Returns the format enum directly, and the bytes reached through GetBytes must be read
    ''' according to it.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Function GetPixelFormat() As _BMDPixelFormat
    ''' <summary>
    ''' Returns the current flags, which SetFlags below replaces.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.PreserveSig Or Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Function GetFlags() As _BMDFrameFlags
    ''' <summary>
    ''' Returns a raw pointer into memory owned by the native frame. The pointer is valid only while
    ''' that frame is alive, so read or write through it before the frame wrapper is released.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Sub GetBytes(<Runtime.InteropServices.Out()> ByRef buffer As IntPtr)
    ''' <summary>
    ''' Returns a timecode object for the requested format as a wrapper. SetTimecode and
    ''' SetTimecodeFromComponents below write the same data.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Sub GetTimecode(<Runtime.InteropServices.[In]()> ByVal format As _BMDTimecodeFormat, _
 <Runtime.InteropServices.Out(), _
  Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef timecode As IDeckLinkTimecode)

    ''' <summary>
    ''' Last of the redeclared base members; everything after it belongs only to this interface. A
    ''' member inserted above this point would shift SetFlags and every later slot.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Shadows Sub GetAncillaryData(<Runtime.InteropServices.Out(), _
  Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByRef ancillary As IDeckLinkVideoFrameAncillary)

    '  HRESULT          SetFlags (/* in */ BMDFrameFlags newFlags);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetFlags(<Runtime.InteropServices.[In]()> ByVal newFlags As _BMDFrameFlags)

    '  HRESULT          SetTimecode (/* in */ BMDTimecodeFormat format, /* in */ IDeckLinkTimecode* timecode);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetTimecode(<Runtime.InteropServices.[In]()> ByVal format As _BMDTimecodeFormat, <Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal timecode As IDeckLinkTimecode)

    '  HRESULT          SetTimecodeFromComponents (/* in */ BMDTimecodeFormat format, /* in */ uint8_t hours, /* in */ uint8_t minutes, /* in */ uint8_t seconds, /* in */ uint8_t frames, /* in */ BMDTimecodeFlags flags);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetTimecodeFromComponents(<Runtime.InteropServices.[In]()> ByVal format As _BMDTimecodeFormat, _
                                  <Runtime.InteropServices.[In]()> ByVal hours As Byte, _
                                  <Runtime.InteropServices.[In]()> ByVal minutes As Byte, _
                                  <Runtime.InteropServices.[In]()> ByVal seconds As Byte, _
                                  <Runtime.InteropServices.[In]()> ByVal frames As Byte, _
                                  <Runtime.InteropServices.[In]()> ByVal flags As _BMDTimecodeFlags)

    '  HRESULT          SetAncillaryData (/* in */ IDeckLinkVideoFrameAncillary* ancillary);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetAncillaryData(<Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.[Interface])> ByVal ancillary As IDeckLinkVideoFrameAncillary)

    '  HRESULT          SetTimecodeUserBits (/* in */ BMDTimecodeFormat format, /* in */ BMDTimecodeUserBits userBits);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub SetTimecodeUserBits(<Runtime.InteropServices.[In]()> ByVal format As _BMDTimecodeFormat, <Runtime.InteropServices.[In]()> ByVal userBits As UInt32)

End Interface
''' <summary>
''' Registers a managed IDeckLinkNotificationCallback for one topic. Unsubscribe takes the same
''' topic and callback pair, so the caller has to keep the callback instance to undo a subscription.
''' While native code holds the callback's COM callable wrapper, the managed object stays reachable.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("0A1FB207-E215-441B-9B19-6FA1575946C5")> _
Public Interface IDeckLinkNotification

    '  HRESULT Subscribe ([in] BMDNotifications topic, [in] IDeckLinkNotificationCallback* theCallback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Subscribe(<Runtime.InteropServices.[In]()> ByVal topic As _BMDNotifications, _
                   <Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkNotificationCallback)

    '  HRESULT Unsubscribe ([in] BMDNotifications topic, [in] IDeckLinkNotificationCallback* theCallback);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Unsubscribe(<Runtime.InteropServices.[In]()> ByVal topic As _BMDNotifications, _
                     <Runtime.InteropServices.[In](), _
   Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.[Interface])> ByVal theCallback As IDeckLinkNotificationCallback)

End Interface  'IDeckLinkNotification 

''' <summary>
''' Receives Notify calls for subscribed topics. What param1 and param2 mean depends on the topic
''' and is not fixed by this declaration. Returning normally reports success, and an exception that
''' escapes Notify becomes a failing HRESULT for the native caller.
''' </summary>
<System.Runtime.InteropServices.ComImport(), _
 System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), _
 System.Runtime.InteropServices.Guid("B002A1EC-070D-4288-8289-BD5D36E5FF0D")> _
Public Interface IDeckLinkNotificationCallback

    '  HRESULT Notify ([in] BMDNotifications topic, [in] uint64_t param1, [in] uint64_t param2);
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.InternalCall)> _
    Sub Notify(<Runtime.InteropServices.[In]()> ByVal topic As _BMDNotifications, <Runtime.InteropServices.[In]()> ByVal param1 As UInt64, <Runtime.InteropServices.[In]()> ByVal param2 As UInt64)

End Interface  'IDeckLinkNotificationCallback 

End Namespace
