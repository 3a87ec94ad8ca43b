' Declares COM interop views of the DeckLink video frame, timecode, conversion, screen-preview and
' output interfaces so managed code can call the native driver objects directly. Each interface is
' bound by its GUID and called through its vtable, so member order must match the native
' declaration slot for slot. Output interfaces create and schedule frames that expose
' IDeckLinkVideoFrame, schedule audio, and take callback objects; frames, timecodes and callbacks
' pass between these interfaces as COM references. The _v7_6, _v7_3 and _v9_9 interfaces each have
' their own GUID and member set, so each must be used only with an object queried for that GUID.
Imports System.Runtime.InteropServices

''' <summary>
''' ComImport with InterfaceIsIUnknown makes the runtime QueryInterface for this GUID on cast and
''' then call members by vtable slot in declared order, so inserting, removing or reordering a
''' member sends every later call to the wrong native method.
''' </summary>
<ComImport(), Guid("3F716FE0-F023-4111-BE5D-EF4414C05B17"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkVideoFrame

	''' <summary>
	''' PreserveSig hands back the native return value as is instead of reading it as an HRESULT;
	''' native long is 32 bits on Windows, hence Integer.
	''' </summary>
	<PreserveSig()> Function GetWidth() As Integer		' [propget] long GetWidth();
	<PreserveSig()> Function GetHeight() As Integer		' [propget] long GetHeight ();
	''' <summary>
	''' Row stride in bytes; step by this value, not by width, between rows, so a frame of 1080 rows
	''' at 3840 bytes each spans 3840 × 1080 = 4,147,200 bytes.
	''' </summary>
	<PreserveSig()> Function GetRowBytes() As Integer	' [propget] long FlGetRowBytesags();
	<PreserveSig()> Function GetPixelFormat() As _BMDPixelFormat	' [propget] BMDPixelFormat GetPixelFormat();
	<PreserveSig()> Function GetFlags() As _BMDFrameFlags			' [propget] BMDFrameFlags GetFlags();
	''' <summary>
	''' Without PreserveSig a failing HRESULT is raised as an exception; on success buffer is a raw
	''' pointer into the frame's native memory, which the garbage collector does not track, so the
	''' frame object must stay referenced while the pointer is used.
	''' </summary>
	Sub GetBytes(<Out()> ByRef buffer As IntPtr)		' HRESULT GetBytes ([output] void **buffer);
	''' <summary>
	''' The out timecode arrives wrapped as a managed interface reference; any failing HRESULT
	''' throws, so code probing for timecode needs a Try block.
	''' </summary>
	Sub GetTimecode(<[In]()> format As _BMDTimecodeFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode)
	''' <summary>
	''' Same exception behaviour as GetTimecode; the returned ancillary object is held by a runtime
	''' callable wrapper until released or collected.
	''' </summary>
	Sub GetAncillaryData(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
End Interface

<ComImport(), Guid("3BBCB8A2-DA2C-42D9-B5D8-88083644E99A"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkVideoConversion
	''' <summary>
	''' Both frames are passed In as COM references for the duration of the call and must implement
	''' IDeckLinkVideoFrame, not IDeckLinkVideoFrame_v7_6.
	''' </summary>
	Sub ConvertFrame( <[In](), MarshalAs(UnmanagedType.Interface)> srcFrame As IDeckLinkVideoFrame, <[In](), MarshalAs(UnmanagedType.Interface)> dstFrame As IDeckLinkVideoFrame)      ' HRESULT ConvertFrame (IDeckLinkVideoFrame* srcFrame, IDeckLinkVideoFrame* dstFrame);
End Interface

<ComImport(), Guid("3EB504C9-F97D-40FE-A158-D407D48CB53B"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkVideoConversion_v7_6
	''' <summary>
	''' Takes only IDeckLinkVideoFrame_v7_6 frames; its distinct GUID means it cannot stand in for
	''' IDeckLinkVideoConversion.
	''' </summary>
	Sub ConvertFrame( <[In](), MarshalAs(UnmanagedType.Interface)> srcFrame As IDeckLinkVideoFrame_v7_6, <[In](), MarshalAs(UnmanagedType.Interface)> dstFrame As IDeckLinkVideoFrame_v7_6)      ' HRESULT ConvertFrame (IDeckLinkVideoFrame* srcFrame, IDeckLinkVideoFrame* dstFrame);
End Interface

<ComImport(), Guid("EFB9BCA6-A521-44F7-BD69-2332F24D9EE6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkTimecode_v7_6
	''' <summary>
	''' Binary-coded decimal stores each digit in four bits; PreserveSig returns it directly as an
	''' unsigned 32-bit value.
	''' </summary>
	<PreserveSig()> Function GetBCD() As UInteger									 ' [propget] BMDTimeCodeBCD GetBCD ();
	''' <summary>
	''' Each ByRef Byte maps to a native unsigned char pointer, so all four fields come back from a
	''' single call.
	''' </summary>
	Sub GetComponents(<Out()> ByRef hours As Byte, <Out()> ByRef minutes As Byte, <Out()> ByRef seconds As Byte, <Out()> ByRef frames As Byte)				' HRESULT GetComponents (unsigned char *hours, unsigned char *minutes, unsigned char *seconds, unsigned char *frames);
	''' <summary>
	''' The marshaller converts the native BSTR into a managed String and frees the native copy,
	''' leaving the caller nothing to release.
	''' </summary>
	Sub GetString( <Out(), MarshalAs(UnmanagedType.BStr)> ByRef timecode As String  ) ' HRESULT GetString (BSTR* timecode);
	<PreserveSig()> Function GetFlags() As _BMDTimecodeFlags						 ' [propget] BMDTimecodeFlags GetFlags ();

End Interface

<ComImport(), Guid("BC6CFBD3-8317-4325-AC1C-1216391E9340"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkTimecode
	<PreserveSig()> Function GetBCD() As UInteger ' [propget] BMDTimeCodeBCD GetBCD ();
	Sub GetComponents(<Out()> ByRef hours As Byte, <Out()> ByRef minutes As Byte, <Out()> ByRef seconds As Byte, <Out()> ByRef frames As Byte)               ' HRESULT GetComponents (unsigned char *hours, unsigned char *minutes, unsigned char *seconds, unsigned char *frames);
	Sub GetString(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef timecode As String) ' HRESULT GetString (BSTR* timecode);
	<PreserveSig()> Function GetFlags() As _BMDTimecodeFlags                         ' [propget] BMDTimecodeFlags GetFlags ();
	''' <summary>
	''' Placed after the four members shared with IDeckLinkTimecode_v7_6, so those slots line up in
	''' both interfaces; only this interface exposes user bits.
	''' </summary>
	Sub GetTimecodeUserBits(<Out()> ByRef userBits As UInteger)
End Interface

<ComImport(), Guid("373F499D-4B4D-4518-AD22-6354E5A5825E"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkScreenPreviewCallback_v7_6
	''' <summary>
	''' A managed class implementing this interface is exposed to native code as a COM callable
	''' wrapper, and the driver invokes DrawFrame with an IDeckLinkVideoFrame_v7_6 frame passed In.
	''' </summary>
	Sub DrawFrame(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame_v7_6) ' HRESULT DrawFrame (IDeckLinkVideoFrame* theFrame);
End Interface

<ComImport(), Guid("B1D3F49A-85FE-4C5D-95C8-0B5D5DCCD438"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkScreenPreviewCallback
	''' <summary>
	''' Same callback shape as the _v7_6 form but receives IDeckLinkVideoFrame; the two are not
	''' interchangeable because their GUIDs differ.
	''' </summary>
	Sub DrawFrame(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame) ' HRESULT DrawFrame (IDeckLinkVideoFrame* theFrame);
End Interface


''' <summary>
''' Differs from IDeckLinkOutput_v9_9 by its _v7_6 iterator, frame, preview and completion callback
''' types, a three-argument DoesSupportVideoMode and no GetReferenceStatus, so later slots sit at
''' other offsets.
''' </summary>
<ComImport(), Guid("29228142-EB8C-4141-A621-F74026450955"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkOutput_v7_6
	''' <summary>
	''' The support verdict comes back in result; only a failing HRESULT throws.
	''' </summary>
	Sub DoesSupportVideoMode(displayMode As _BMDDisplayMode, pixelFormat As _BMDPixelFormat, <Out()> ByRef result As _BMDDisplayModeSupport)
	Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator_v7_6)
	Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.Interface)> previewCallback As IDeckLinkScreenPreviewCallback_v7_6) ' HRESULT SetScreenPreviewCallback (IDeckLinkScreenPreviewCallback *previewCallback);
	Sub EnableVideoOutput(displayMode As _BMDDisplayMode, flags As _BMDVideoOutputFlags)
	Sub DisableVideoOutput()
	Sub SetVideoOutputFrameMemoryAllocator(<[In](), MarshalAs(UnmanagedType.Interface)> theAllocator As IDeckLinkMemoryAllocator) ' HRESULT SetVideoOutputFrameMemoryAllocator (IDeckLinkDeckLinkMemoryAllocator *theAllocator);
	''' <summary>
	''' rowBytes must cover one full row in the chosen pixel format, e.g. 1920 pixels at 2 bytes per
	''' pixel need at least 3840; the new frame is returned held by a runtime callable wrapper.
	''' </summary>
	Sub CreateVideoFrame(ByVal width As Integer, ByVal height As Integer, ByVal rowBytes As Integer, pixelFormat As _BMDPixelFormat, flags As _BMDFrameFlags, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkMutableVideoFrame_v7_6) ' HRESULT CreateVideoFrame (long width, long height, long rowBytes, BMDPixelFormat pixelFormat, BMDFrameFlags flags, IDeckLinkMutableVideoFrame **outFrame);
	Sub CreateAncillaryData(pixelFormat As _BMDPixelFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outBuffer As IDeckLinkVideoFrameAncillary) ' HRESULT ----Ancillary (BMDPixelFormat pixelFormat, IDeckLinkVideoFrameAncillary **outBuffer);
	Sub DisplayVideoFrameSync(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame_v7_6) ' HRESULT DisplayVideoFrameSync (IDeckLinkVideoFrame* theFrame);
	''' <summary>
	''' displayTime and displayDuration count in timeScale units: with timeScale 30000 and duration
	''' 1001 each frame lasts about 33.4 ms and frame n goes at n × 1001.
	''' </summary>
	Sub ScheduleVideoFrame(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame_v7_6, ByVal displayTime As Long, ByVal displayDuration As Long, ByVal timeScale As Long) ' HRESULT ScheduleVideoFrame (IDeckLinkMutableVideoFrame *theFrame, BMDTimeValue displayTime, BMDTimeValue displayDuration, BMDTimeScale timeScale);
	Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkVideoOutputCallback_v7_6) ' HRESULT SetScheduledFrameCompletionCallback (IDeckLinkVideoOutputCallback *theCallback);
	Sub GetBufferedVideoFrameCount(<Out()> ByRef bufferedFrameCount As UInteger) ' HRESULT GetBufferedVideoFrameCount (uint32_t *bufferedFrameCount);
	Sub EnableAudioOutput(sampleRate As _BMDAudioSampleRate, sampleType As _BMDAudioSampleType, channelCount As UInteger, streamType As _BMDAudioOutputStreamType)
	Sub DisableAudioOutput()
	''' <summary>
	''' buffer holds interleaved sample frames, e.g. 1600 frames of 2 channels at 16 bits take 1600
	''' × 2 × 2 = 6400 bytes; sampleFramesWritten reports how many were taken, so any remainder is
	''' resubmitted from that offset.
	''' </summary>
	Sub WriteAudioSamplesSync(<[In]()> buffer As IntPtr, sampleFrameCount As UInteger, <Out()> ByRef sampleFramesWritten As UInteger)
	Sub BeginAudioPreroll()
	Sub EndAudioPreroll()
	''' <summary>
	''' streamTime uses timeScale units like ScheduleVideoFrame, so with timeScale 48000 a
	''' streamTime of 48000 sits one second into the stream.
	''' </summary>
	Sub ScheduleAudioSamples(<[In]()> buffer As IntPtr, sampleFrameCount As UInteger, streamTime As Long, timeScale As Long, <Out()> ByRef sampleFramesWritten As UInteger) ' HRESULT ScheduleAudioSamples (void *buffer, unsigned long sampleFrameCount, BMDTimeValue streamTime, BMDTimeScale timeScale, unsigned long *sampleFramesWritten);
	Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleFrameCount As UInteger)
	Sub FlushBufferedAudioSamples()
	Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkAudioOutputCallback)
	Sub StartScheduledPlayback(playbackStartTime As Long, timeScale As Long, playbackSpeed As Double)
	''' <summary>
	''' actualStopTime reports, in timeScale units, when playback actually halted, which can differ
	''' from stopPlaybackAtTime.
	''' </summary>
	Sub StopScheduledPlayback(stopPlaybackAtTime As Long, <Out()> ByRef actualStopTime As Long, timeScale As Long)
	''' <summary>
	''' active is a 32-bit native BOOL, so any nonzero value means playback is running.
	''' </summary>
	Sub IsScheduledPlaybackRunning(<Out()> ByRef active As Integer)
	Sub GetScheduledStreamTime(desiredTimeScale As Long, <Out()> ByRef streamTime As Long, <Out()> ByRef playbackSpeed As Double)
	''' <summary>
	''' Returns the hardware time, the position inside the current frame and the frame length, all
	''' in desiredTimeScale units; at 30000 for 1001-unit frames ticksPerFrame would read 1001.
	''' </summary>
	Sub GetHardwareReferenceClock(desiredTimeScale As Long, <Out()> ByRef hardwareTime As Long, <Out()> ByRef timeInFrame As Long, <Out()> ByRef ticksPerFrame As Long)
End Interface

''' <summary>
''' Takes the non-_v7_6 frame, iterator, preview and completion callback types and marks every
''' parameter In or Out explicitly; those attributes set marshalling direction only and leave the
''' vtable unchanged.
''' </summary>
<ComImport(), Guid("A3EF0963-0862-44ED-92A9-EE89ABF431C7"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkOutput_v9_9
	''' <summary>
	''' Unlike the _v7_6 and _v7_3 forms, takes output flags and also returns the matching display
	''' mode object through resultDisplayMode.
	''' </summary>
	Sub DoesSupportVideoMode(<[In]()> displayMode As _BMDDisplayMode, <[In]()> pixelFormat As _BMDPixelFormat, <[In]()> flags As _BMDVideoOutputFlags, <Out()> ByRef result As _BMDDisplayModeSupport, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef resultDisplayMode As IDeckLinkDisplayMode)
	Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator)
	Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.Interface)> previewCallback As IDeckLinkScreenPreviewCallback) ' HRESULT SetScreenPreviewCallback (IDeckLinkScreenPreviewCallback *previewCallback);
	Sub EnableVideoOutput(<[In]()> displayMode As _BMDDisplayMode, <[In]()> flags As _BMDVideoOutputFlags)
	Sub DisableVideoOutput()
	Sub SetVideoOutputFrameMemoryAllocator(<[In], MarshalAs(UnmanagedType.Interface)> theAllocator As IDeckLinkMemoryAllocator) ' HRESULT SetVideoOutputFrameMemoryAllocator (IDeckLinkMemoryAllocator *theAllocator);
	Sub CreateVideoFrame(<[In]()> width As Integer, <[In]()> height As Integer, <[In]()> rowBytes As Integer, <[In]()> pixelFormat As _BMDPixelFormat, <[In]()> flags As _BMDFrameFlags, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkMutableVideoFrame) ' HRESULT CreateVideoFrame (long width, long height, long rowBytes, BMDPixelFormat pixelFormat, BMDFrameFlags flags, IDeckLinkMutableVideoFrame **outFrame);
	Sub CreateAncillaryData(<[In]()> pixelFormat As _BMDPixelFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outBuffer As IDeckLinkVideoFrameAncillary) ' HRESULT ----Ancillary (BMDPixelFormat pixelFormat, IDeckLinkVideoFrameAncillary **outBuffer);
	Sub DisplayVideoFrameSync(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame) ' HRESULT DisplayVideoFrameSync (IDeckLinkVideoFrame* theFrame);
	Sub ScheduleVideoFrame(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame, <[In]()> displayTime As Long, <[In]()> displayDuration As Long, <[In]()> timeScale As Long) ' HRESULT ScheduleVideoFrame (IDeckLinkMutableVideoFrame *theFrame, BMDTimeValue displayTime, BMDTimeValue displayDuration, BMDTimeScale timeScale);
	Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkVideoOutputCallback) ' HRESULT SetScheduledFrameCompletionCallback (IDeckLinkVideoOutputCallback *theCallback);
	Sub GetBufferedVideoFrameCount(<Out()> ByRef bufferedFrameCount As UInteger) ' HRESULT GetBufferedVideoFrameCount (uint32_t *bufferedFrameCount);
	Sub EnableAudioOutput(<[In]()> sampleRate As _BMDAudioSampleRate, <[In]()> sampleType As _BMDAudioSampleType, <[In]()> channelCount As UInteger, <[In]()> streamType As _BMDAudioOutputStreamType)
	Sub DisableAudioOutput()
	Sub WriteAudioSamplesSync(<[In]()> buffer As IntPtr, <[In]()> sampleFrameCount As UInteger, <Out()> ByRef sampleFramesWritten As UInteger)
	Sub BeginAudioPreroll()
	Sub EndAudioPreroll()
	Sub ScheduleAudioSamples(<[In]()> buffer As IntPtr, <[In]()> sampleFrameCount As UInteger, <[In]()> streamTime As Long, <[In]()> timeScale As Long, <Out()> ByRef sampleFramesWritten As UInteger) ' HRESULT ScheduleAudioSamples (void *buffer, unsigned long sampleFrameCount, BMDTimeValue streamTime, BMDTimeScale timeScale, unsigned long *sampleFramesWritten);
	Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleFrameCount As UInteger)
	Sub FlushBufferedAudioSamples()
	Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkAudioOutputCallback)
	Sub StartScheduledPlayback(<[In]()> playbackStartTime As Long, <[In]()> timeScale As Long, <[In]()> playbackSpeed As Double)
	Sub StopScheduledPlayback(<[In]()> stopPlaybackAtTime As Long, <Out()> ByRef actualStopTime As Long, <[In]()> timeScale As Long)
	Sub IsScheduledPlaybackRunning(<Out()> ByRef active As Integer)
	Sub GetScheduledStreamTime(<[In]()> desiredTimeScale As Long, <Out()> ByRef streamTime As Long, <Out()> ByRef playbackSpeed As Double)
	''' <summary>
	''' Sits before GetHardwareReferenceClock, so that clock call occupies a later slot here than in
	''' IDeckLinkOutput_v7_6.
	''' </summary>
	Sub GetReferenceStatus(<Out()> ByRef referenceStatus As _BMDReferenceStatus)
	Sub GetHardwareReferenceClock(<[In]()> desiredTimeScale As Long, <Out()> ByRef hardwareTime As Long, <Out()> ByRef timeInFrame As Long, <Out()> ByRef ticksPerFrame As Long)
End Interface

''' <summary>
''' Pairs the non-_v7_6 preview and completion callback types with _v7_6 iterator, frame and mutable
''' frame types, and ends with a two-argument GetHardwareReferenceClock.
''' </summary>
<ComImport(), Guid("271C65E3-C323-4344-A30F-D908BCB20AA3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkOutput_v7_3
	Sub DoesSupportVideoMode(displayMode As _BMDDisplayMode, pixelFormat As _BMDPixelFormat, <Out()> ByRef result As _BMDDisplayModeSupport)
	Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator_v7_6)
	Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.Interface)> previewCallback As IDeckLinkScreenPreviewCallback) ' HRESULT SetScreenPreviewCallback (IDeckLinkScreenPreviewCallback *previewCallback);
	Sub EnableVideoOutput(displayMode As _BMDDisplayMode, flags As _BMDVideoOutputFlags)
	Sub DisableVideoOutput()
	Sub SetVideoOutputFrameMemoryAllocator(<[In], MarshalAs(UnmanagedType.Interface)> theAllocator As IDeckLinkMemoryAllocator) ' HRESULT SetVideoOutputFrameMemoryAllocator (IDeckLinkDeckLinkMemoryAllocator *theAllocator);
	Sub CreateVideoFrame(width As Integer, height As Integer, rowBytes As Integer, pixelFormat As _BMDPixelFormat, flags As _BMDFrameFlags, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkMutableVideoFrame_v7_6) ' HRESULT CreateVideoFrame (long width, long height, long rowBytes, BMDPixelFormat pixelFormat, BMDFrameFlags flags, IDeckLinkMutableVideoFrame **outFrame);
	Sub CreateAncillaryData(pixelFormat As _BMDPixelFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outBuffer As IDeckLinkVideoFrameAncillary) ' HRESULT ----Ancillary (BMDPixelFormat pixelFormat, IDeckLinkVideoFrameAncillary **outBuffer);
	Sub DisplayVideoFrameSync(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame_v7_6) ' HRESULT DisplayVideoFrameSync (IDeckLinkVideoFrame* theFrame);
	Sub ScheduleVideoFrame(<[In](), MarshalAs(UnmanagedType.Interface)> theFrame As IDeckLinkVideoFrame_v7_6, displayTime As Long, displayDuration As Long, timeScale As Long)		' HRESULT ScheduleVideoFrame (IDeckLinkMutableVideoFrame *theFrame, BMDTimeValue displayTime, BMDTimeValue displayDuration, BMDTimeScale timeScale);
	Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkVideoOutputCallback) ' HRESULT SetScheduledFrameCompletionCallback (IDeckLinkVideoOutputCallback *theCallback);
	Sub GetBufferedVideoFrameCount(<Out()> ByRef bufferedFrameCount As UInteger ) 'HRESULT GetBufferedVideoFrameCount(uint32_t *bufferedFrameCount );
	Sub EnableAudioOutput(sampleRate As _BMDAudioSampleRate, sampleType As _BMDAudioSampleType, channelCount As UInteger, streamType As _BMDAudioOutputStreamType)
	Sub DisableAudioOutput()
	Sub WriteAudioSamplesSync(<[In]()> buffer As IntPtr, sampleFrameCount As UInteger, <Out()> ByRef sampleFramesWritten As UInteger)
	Sub BeginAudioPreroll()
	Sub EndAudioPreroll()
	Sub ScheduleAudioSamples(<[In]()> buffer As IntPtr, sampleFrameCount As UInteger, streamTime As Long, timeScale As Long, <Out()> ByRef sampleFramesWritten As UInteger) ' HRESULT ScheduleAudioSamples (void *buffer, unsigned long sampleFrameCount, BMDTimeValue streamTime, BMDTimeScale timeScale, unsigned long *sampleFramesWritten);
	Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleFrameCount As UInteger)
	Sub FlushBufferedAudioSamples()
	Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> theCallback As IDeckLinkAudioOutputCallback)
	Sub StartScheduledPlayback(playbackStartTime As Long, timeScale As Long, playbackSpeed As Double)
	Sub StopScheduledPlayback(stopPlaybackAtTime As Long, <Out()> ByRef actualStopTime As Long, timeScale As Long)
	Sub IsScheduledPlaybackRunning(<Out()> ByRef active As Integer)
	''' <summary>
	''' Gives only elapsed time since the scheduler began, in desiredTimeScale units, with no
	''' in-frame position or frame length, so code written for the four-argument form does not fit
	''' this interface.
	''' </summary>
	Sub GetHardwareReferenceClock(desiredTimeScale As Long, <Out()> ByRef elapsedTimeSinceSchedulerBegan As Long)
End Interface
