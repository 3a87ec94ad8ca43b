' Declares managed views of native COM interfaces for device iteration, keying, buffer allocation,
' mutable frames, notifications and video and audio output, so callers can use the runtime
' callable wrappers the native library returns. Each interface's GUID is the IID the runtime
' passes to QueryInterface when a wrapper is cast to that type. With InterfaceIsIUnknown, the
' declaration order of the members fixes the vtable slot each call uses, counting from the three
' IUnknown slots. Reordering, inserting or removing a member therefore sends calls to the wrong
' native method. Interfaces with numeric suffixes have their own GUIDs and signatures, so a cast
' to one succeeds only if the native object answers for that IID.
Option Strict On

Imports System.Runtime.InteropServices

#Region "Interfaces"

''' <summary>
''' Next is not PreserveSig, so a failing HRESULT becomes a COMException. Any success HRESULT
''' returns normally and leaves whatever the native side wrote in deckLinkInstance.
''' </summary>
<ComImport(), _
Guid("50FB36CD-3063-4B73-BDBB-958087F2D8BA"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkIterator

    Sub [Next](<Out(), MarshalAs(UnmanagedType.Interface)> ByRef deckLinkInstance As IDeckLink)

End Interface


''' <summary>
''' This has the same single-slot layout as IDeckLinkIterator but yields the suffixed device type
''' under a separate IID. The two interfaces are not interchangeable through a cast.
''' </summary>
<ComImport(), _
Guid("74E936FC-CC28-4A67-81A0-1E94E52D4E69"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkIterator_v8_0

    Sub [Next](<Out(), MarshalAs(UnmanagedType.Interface)> ByRef deckLinkInstance As IDeckLink_v8_0)

End Interface

<ComImport(), _
Guid("89AFCAF5-65F8-421E-98F7-96FE5F5BFBA3"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkKeyer

    ''' <summary>
    ''' isExternal is an Integer, so it crosses as a plain 4-byte value with no Boolean conversion.
    ''' </summary>
    Sub Enable(<[In]()> ByVal isExternal As Integer)
    Sub SetLevel(<[In]()> ByVal level As Byte)
    ''' <summary>
    ''' Frame counts are unsigned 32-bit values, so negative counts cannot be expressed from this
    ''' side.
    ''' </summary>
    Sub RampUp(<[In]()> ByVal numberOfFrames As UInt32)
    Sub RampDown(<[In]()> ByVal numberOfFrames As UInt32)
    Sub Disable()

End Interface


''' <summary>
''' A managed class implementing this is reached by native code through a COM callable wrapper. The
''' IntPtr from AllocateBuffer must be memory that does not move, such as unmanaged memory, because
''' native code keeps the raw address until that same pointer comes back through ReleaseBuffer.
''' </summary>
<ComImport(), _
Guid("B36EB6E7-9D29-4AA8-92EF-843B87A289E8"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkMemoryAllocator
    Sub AllocateBuffer(<[In]()> ByVal bufferSize As UInt32, <Out()> ByRef allocatedBuffer As IntPtr)
    Sub ReleaseBuffer(<[In]()> ByVal buffer As IntPtr)
    Sub Commit()
    Sub Decommit()
End Interface

''' <summary>
''' COM interop does not lay out inherited interface members in the vtable. The base frame's getters
''' are therefore redeclared with Shadows, in the same order, so that SetFlags and the later setters
''' land in the slots after them.
''' </summary>
<ComImport(), _
Guid("69E2639F-40DA-4E19-B6F2-20ACE815C390"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkMutableVideoFrame
    Inherits IDeckLinkVideoFrame

    ''' <summary>
    ''' With PreserveSig, the native return value is handed back directly, with no HRESULT check and
    ''' no exception.
    ''' </summary>
    <PreserveSig()> Shadows Function GetWidth() As Integer
    <PreserveSig()> Shadows Function GetHeight() As Integer
    <PreserveSig()> Shadows Function GetRowBytes() As Integer
    <PreserveSig()> Shadows Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig()> Shadows Function GetFlags() As _BMDFrameFlags
    ''' <summary>
    ''' GetBytes returns a raw pointer into frame memory that the managed side does not own or
    ''' track.
    ''' </summary>
    Shadows Sub GetBytes(<Out()> ByRef buffer As IntPtr)
    Shadows Sub GetTimecode(<[In]()> ByVal format As _BMDTimecodeFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode)
    Shadows Sub GetAncillaryData(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
    ''' <summary>
    ''' The setters begin after the eight redeclared slots, so anything inserted above this line
    ''' shifts every setter.
    ''' </summary>
    Sub SetFlags(<[In]()> ByVal newFlags As _BMDFrameFlags)
    Sub SetTimecode(<[In]()> ByVal format As _BMDTimecodeFormat, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal timecode As IDeckLinkTimecode)
    ''' <summary>
    ''' Each component is a single byte, so values above 255 cannot be passed. Nothing here checks
    ''' the ranges of hours, minutes, seconds or frames.
    ''' </summary>
    Sub SetTimecodeFromComponents(<[In]()> ByVal format As _BMDTimecodeFormat, <[In]()> ByVal hours As Byte, <[In]()> ByVal minutes As Byte, <[In]()> ByVal seconds As Byte, <[In]()> ByVal frames As Byte, <[In]()> ByVal flags As _BMDTimecodeFlags)
    Sub SetAncillaryData(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal ancillary As IDeckLinkVideoFrameAncillary)
    ''' <summary>
    ''' This is the last slot of this interface. The suffixed mutable frame below ends at
    ''' SetAncillaryData instead.
    ''' </summary>
    Sub SetTimecodeUserBits(<[In]()> ByVal format As _BMDTimecodeFormat, <[In]()> ByVal userBits As UInt32)
End Interface


''' <summary>
''' This follows the same redeclare-then-extend layout, but against the suffixed base frame and
''' timecode types. ByVal parameters without an explicit In attribute are still marshalled inward
''' only.
''' </summary>
<ComImport(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("46FCEE00-B4E6-43D0-91C0-023A7FCEB34F")> _
Public Interface IDeckLinkMutableVideoFrame_v7_6
    Inherits IDeckLinkVideoFrame_v7_6

    <PreserveSig()> Shadows Function GetWidth() As Integer
    <PreserveSig()> Shadows Function GetHeight() As Integer
    <PreserveSig()> Shadows Function GetRowBytes() As Integer
    <PreserveSig()> Shadows Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig()> Shadows Function GetFlags() As _BMDFrameFlags
    Shadows Sub GetBytes(<Out()> ByRef buffer As IntPtr)
    Shadows Sub GetTimecode(ByVal format As _BMDTimecodeFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode_v7_6)
    Shadows Sub GetAncillaryData(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
    Sub SetFlags(ByVal newFlags As _BMDFrameFlags)
    Sub SetTimecode(ByVal format As _BMDTimecodeFormat, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal timecode As IDeckLinkTimecode_v7_6)
    Sub SetTimecodeFromComponents(ByVal format As _BMDTimecodeFormat, ByVal hours As Byte, ByVal minutes As Byte, ByVal seconds As Byte, ByVal frames As Byte, ByVal flags As _BMDTimecodeFlags)
    Sub SetAncillaryData(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal ancillary As IDeckLinkVideoFrameAncillary)
End Interface


''' <summary>
''' Subscribe and Unsubscribe both take the topic together with the callback object. Removing a
''' registration presumably means passing the same pair that was subscribed.
''' </summary>
<ComImport(), _
Guid("0A1FB207-E215-441B-9B19-6FA1575946C5"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkNotification
    Sub Subscribe(<[In]()> _
    ByVal topic As _BMDNotifications, _
    <[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkNotificationCallback)
    Sub Unsubscribe(<[In]()> _
    ByVal topic As _BMDNotifications, <[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkNotificationCallback)
End Interface

<ComImport(), _
Guid("B002A1EC-070D-4288-8289-BD5D36E5FF0D"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkNotificationCallback
    ''' <summary>
    ''' When a managed class implements Notify, an exception escaping it is converted into a failure
    ''' HRESULT for the native caller rather than propagating. param1 and param2 cross as 64-bit
    ''' unsigned values.
    ''' </summary>
    Sub Notify(<[In]()> ByVal topic As _BMDNotifications, <[In]()> ByVal param1 As ULong, <[In]()> ByVal param2 As ULong)
End Interface


<ComImport(), _
Guid("CC5C8A6E-3F2F-4B3A-87EA-FD78AF300564"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
   Public Interface IDeckLinkOutput
    ''' <summary>
    ''' Two results come back: the support level and a display mode object. Both are written by the
    ''' native call through Out parameters.
    ''' </summary>
    Sub DoesSupportVideoMode(<[In]()> ByVal displayMode As _BMDDisplayMode, _
        <[In]()> ByVal pixelFormat As _BMDPixelFormat, <[In]()> ByVal flags As _BMDVideoOutputFlags, _
        <Out()> ByRef result As _BMDDisplayModeSupport, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef resultDisplayMode As IDeckLinkDisplayMode)
    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator)
    Sub SetScreenPreviewCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal previewCallback As IDeckLinkScreenPreviewCallback)
    Sub EnableVideoOutput(<[In]()> ByVal displayMode As _BMDDisplayMode, <[In]()> ByVal flags As _BMDVideoOutputFlags)
    Sub DisableVideoOutput()
    ''' <summary>
    ''' The allocator passed here is the IDeckLinkMemoryAllocator declared above, exposed to native
    ''' code through its COM callable wrapper.
    ''' </summary>
    Sub SetVideoOutputFrameMemoryAllocator(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theAllocator As IDeckLinkMemoryAllocator)

    ' Frame Creation
    Sub CreateVideoFrame(<[In]()> ByVal width As Integer, _
                <[In]()> ByVal height As Integer, _
                <[In]()> ByVal rowBytes As Integer, _
                <[In]()> ByVal pixelFormat As _BMDPixelFormat, _
                <[In]()> ByVal flags As _BMDFrameFlags, _
                <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkMutableVideoFrame)
    ''' <summary>
    ''' The ancillary object returned here is the type accepted by
    ''' IDeckLinkMutableVideoFrame.SetAncillaryData.
    ''' </summary>
    Sub CreateAncillaryData(<[In]()> ByVal pixelFormat As _BMDPixelFormat, <Out(), MarshalAs(UnmanagedType.Interface)> ByRef outBuffer As IDeckLinkVideoFrameAncillary)

    ' Frame Output
    Sub DisplayVideoFrameSync(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame)
    ''' <summary>
    ''' Display time and duration are 64-bit counts interpreted against the timeScale passed
    ''' alongside them, not fixed units.
    ''' </summary>
    Sub ScheduleVideoFrame(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame, <[In]()> ByVal displayTime As Int64, <[In]()> ByVal displayDuration As Int64, <[In]()> ByVal timeScale As Int64)
    Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkVideoOutputCallback)
    Sub GetBufferedVideoFrameCount(<Out()> ByRef bufferedFrameCount As UInt32)

    ' Audio Output
    Sub EnableAudioOutput(<[In]()> ByVal sampleRate As _BMDAudioSampleRate, <[In]()> ByVal sampleType As _BMDAudioSampleType, <[In]()> ByVal channelCount As UInt32, <[In]()> ByVal streamType As _BMDAudioOutputStreamType)
    Sub DisableAudioOutput()
    ''' <summary>
    ''' The number of frames actually written is reported separately from sampleFrameCount. A caller
    ''' has to compare the two to detect a partial write.
    ''' </summary>
    Sub WriteAudioSamplesSync(<[In]()> ByVal buffer As IntPtr, <[In]()> ByVal sampleFrameCount As UInt32, <Out()> ByRef sampleFramesWritten As UInt32)
    ''' <summary>
    ''' BeginAudioPreroll and EndAudioPreroll are separate calls that bracket the preroll period,
    ''' with ScheduleAudioSamples the scheduling call between them.
    ''' </summary>
    Sub BeginAudioPreroll()
    Sub EndAudioPreroll()
    Sub ScheduleAudioSamples(<[In]()> ByVal buffer As IntPtr, <[In]()> ByVal sampleFrameCount As UInt32, <[In]()> ByVal streamTime As Int64, <[In]()> ByVal timeScale As Int64, <Out()> ByRef sampleFramesWritten As UInt32)
    Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleFrameCount As UInt32)
    Sub FlushBufferedAudioSamples()
    Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkAudioOutputCallback)

    ' Output Control
    Sub StartScheduledPlayback(<[In]()> ByVal playbackStartTime As Int64, <[In]()> ByVal timeScale As Int64, <[In]()> ByVal playbackSpeed As Double)
    ''' <summary>
    ''' The Out parameter sits between the two inputs. The argument order must match the native slot
    ''' exactly, because marshalling goes by position.
    ''' </summary>
    Sub StopScheduledPlayback(<[In]()> ByVal stopPlaybackAtTime As Int64, <Out()> ByRef actualStopTime As Int64, <[In]()> ByVal timeScale As Int64)
    ''' <summary>
    ''' The running state comes back as a 4-byte Integer rather than a Boolean.
    ''' </summary>
    Sub IsScheduledPlaybackRunning(<Out()> ByRef active As Integer)
    Sub GetScheduledStreamTime(<[In]()> ByVal desiredTimeScale As Int64, <Out()> ByRef streamTime As Int64, <Out()> ByRef playbackSpeed As Double)
    Sub GetReferenceStatus(<Out()> ByRef referenceStatus As _BMDReferenceStatus)
    ''' <summary>
    ''' All three time outputs are expressed in desiredTimeScale units.
    ''' </summary>
    Sub GetHardwareReferenceClock(<[In]()> ByVal desiredTimeScale As Int64, <Out()> ByRef hardwareTime As Int64, <Out()> ByRef timeInFrame As Int64, <Out()> ByRef ticksPerFrame As Int64)
    Sub GetFrameCompletionReferenceTimestamp(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame, <[In]()> ByVal desiredTimeScale As Int64, <Out()> ByRef frameCompletionTimestamp As Int64)
End Interface

''' <summary>
''' This interface has its own slot list, with fewer parameters on several methods than
''' IDeckLinkOutput. Code written against one cannot call through the other.
''' </summary>
<ComImport(), _
Guid("AE5B3E9B-4E1E-4535-B6E8-480FF52F6CE5"), _
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IDeckLinkOutput_v7_1


    ' Video Output
    Sub DoesSupportVideoMode(ByVal displayMode As _BMDDisplayMode, _
        ByVal pixelFormat As _BMDPixelFormat, _
        <Out()> ByRef result As _BMDDisplayModeSupport)

    Sub GetDisplayModeIterator(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef iterator As IDeckLinkDisplayModeIterator_v7_1)

    Sub EnableVideoOutput(ByVal displayMode As _BMDDisplayMode)

    Sub DisableVideoOutput()

    Sub SetVideoOutputFrameMemoryAllocator(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theAllocator As IDeckLinkMemoryAllocator)


    ' Frame Creation
    Sub CreateVideoFrame(ByVal width As Integer, _
                ByVal height As Integer, _
                ByVal rowBytes As Integer, _
                ByVal pixelFormat As _BMDPixelFormat, _
                ByVal flags As _BMDFrameFlags, _
                <MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkVideoFrame_v7_1)

    ''' <summary>
    ''' This slot has no counterpart in IDeckLinkOutput above. Because it sits here, every later
    ''' slot in this interface is offset by one compared with a layout that lacks it.
    ''' </summary>
    Sub CreateVideoFrameFromBuffer(ByVal buffer As IntPtr, _
                ByVal width As Integer, _
                ByVal height As Integer, _
                ByVal rowBytes As Integer, _
                ByVal pixelFormat As _BMDPixelFormat, _
                ByVal flags As _BMDFrameFlags, _
                <MarshalAs(UnmanagedType.Interface)> ByRef outFrame As IDeckLinkVideoFrame_v7_1)

    ' Frame Output
    Sub DisplayVideoFrameSync(<MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame_v7_1)
    ''' <summary>
    ''' Long and Int64 are the same 64-bit type in VB, so this matches the Int64 times used
    ''' elsewhere.
    ''' </summary>
    Sub ScheduleVideoFrame(<MarshalAs(UnmanagedType.Interface)> ByVal theFrame As IDeckLinkVideoFrame_v7_1, ByVal displayTime As Long, ByVal displayDuration As Long, ByVal timeScale As Long)
    Sub SetScheduledFrameCompletionCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkVideoOutputCallback_v7_1)


    ' Audio Output
    Sub EnableAudioOutput(ByVal sampleRate As _BMDAudioSampleRate, ByVal sampleType As _BMDAudioSampleType, ByVal channelCount As UInt32)
    Sub DisableAudioOutput()
    Sub WriteAudioSamplesSync(ByVal buffer As IntPtr, ByVal sampleFrameCount As UInt32, <Out()> ByRef sampleFramesWritten As UInt32)
    Sub BeginAudioPreroll()
    Sub EndAudioPreroll()
    Sub ScheduleAudioSamples(ByVal buffer As IntPtr, ByVal sampleFrameCount As UInt32, ByVal streamTime As Int64, ByVal timeScale As Int64, <Out()> ByRef sampleFramesWritten As UInt32)
    Sub GetBufferedAudioSampleFrameCount(<Out()> ByRef bufferedSampleCount As UInt32)
    Sub FlushBufferedAudioSamples()
    Sub SetAudioCallback(<[In](), MarshalAs(UnmanagedType.Interface)> ByVal theCallback As IDeckLinkAudioOutputCallback)

    ' Output Control
    Sub StartScheduledPlayback(ByVal playbackStartTime As Int64, ByVal timeScale As Int64, ByVal playbackSpeed As Double)
    ''' <summary>
    ''' actualStopTime is ByRef without an Out attribute, so it is marshalled in both directions and
    ''' its value on entry is also sent to the native call.
    ''' </summary>
    Sub StopScheduledPlayback(ByVal stopPlaybackAtTime As Int64, ByRef actualStopTime As Int64, ByVal timeScale As Int64)
    ''' <summary>
    ''' Only one elapsed time comes back here, unlike the three outputs of GetHardwareReferenceClock
    ''' on IDeckLinkOutput.
    ''' </summary>
    Sub GetHardwareReferenceClock(ByVal desiredTimeScale As Int64, ByRef elapsedTimeSinceSchedulerBegan As Int64)

End Interface

#End Region
