' Declares COM interop views of native DeckLink frame, ancillary-data, 3D, output-callback and
' device interfaces, with several versioned variants side by side. Each Guid is the identifier
' QueryInterface receives when a COM object is cast to that interface. A cast to a versioned
' interface therefore succeeds only if the native object answers that GUID, and otherwise throws
' InvalidCastException. The interfaces derive from IUnknown, so calls bind to vtable slots in
' declaration order; members must not be reordered, inserted or removed. Methods marked
' PreserveSig return the native value directly, while the rest turn a failing HRESULT into a
' COMException.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

#Region " interface IDeckLinkVideoFrame_v7_1 "
''' <summary>
''' InterfaceIsIUnknown puts the first declared method in the slot right after the three IUnknown
''' methods.
''' </summary>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("333F3A10-8C2D-43CF-B79D-46560FEEA1CE")>
Public Interface IDeckLinkVideoFrame_v7_1
    ''' <summary>
    ''' PreserveSig returns the native result unchanged with no HRESULT check, so these getters do
    ''' not raise COMException.
    ''' </summary>
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetFlags() As _BMDFrameFlags
    ''' <summary>
    ''' Without PreserveSig, a failing HRESULT raises COMException. The pixel area spans GetRowBytes
    ''' × GetHeight bytes, for example 3840 × 1080 = 4,147,200. Step between rows by GetRowBytes,
    ''' not by the width.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetBytes(ByRef buffer As IntPtr)
End Interface
#End Region
#Region " interface IDeckLinkVideoFrame_v7_6 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("A8D8238E-6B18-4196-99E1-5AF717B83D32")>
Public Interface IDeckLinkVideoFrame_v7_6
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetFlags() As _BMDFrameFlags
    ''' <summary>
    ''' With &lt;Out&gt;, the marshaller does not pass the incoming IntPtr to native code; it only
    ''' copies the result back.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetBytes(<Out> ByRef buffer As IntPtr)
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetTimecode(format As _BMDTimecodeFormat, <Out> <MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode_v7_6)
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetAncillaryData(<Out> <MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
End Interface
#End Region
#Region " interface IDeckLinkVideoInputFrame_v7_1 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("C8B41D95-8848-40EE-9B37-6E3417FB114B")>
Public Interface IDeckLinkVideoInputFrame_v7_1
    Inherits IDeckLinkVideoFrame_v7_1
    ''' <summary>
    ''' COM interop does not add a base interface's slots to a derived ComImport interface. Every
    ''' base method is therefore redeclared with Overloads, in the base order, ahead of the new
    ''' member. Dropping them would shift GetFrameTime onto GetWidth's slot.
    ''' </summary>
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetFlags() As _BMDFrameFlags
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetBytes(ByRef buffer As IntPtr)
    ''' <summary>
    ''' The times come back relative to the timeScale argument. With timeScale 30000, a
    ''' frameDuration of 1001 means 1001 / 30000 s, about 29.97 frames per second.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetFrameTime(ByRef frameTime As Long, ByRef frameDuration As Long, timeScale As Long)
End Interface
#End Region
#Region " interface IDeckLinkVideoInputFrame_v7_3 "
''' <summary>
''' The base is the v7_6 frame view, so the redeclared prefix includes GetTimecode and
''' GetAncillaryData before GetStreamTime.
''' </summary>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("CF317790-2894-11DE-8C30-0800200C9A66")>
Public Interface IDeckLinkVideoInputFrame_v7_3
    Inherits IDeckLinkVideoFrame_v7_6
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetFlags() As _BMDFrameFlags
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetBytes(<Out> ByRef buffer As IntPtr)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetTimecode(format As _BMDTimecodeFormat, <Out> <MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode_v7_6)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetAncillaryData(<Out> <MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
    ''' <summary>
    ''' Takes the same arguments in the same order as GetFrameTime above, but both times are marked
    ''' &lt;Out&gt;, so their incoming values are not sent.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetStreamTime(<Out> ByRef frameTime As Long, <Out> ByRef frameDuration As Long, timeScale As Long)
End Interface
#End Region
#Region " interface IDeckLinkVideoInputFrame_v7_6 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("9A74FA41-AE9F-47AC-8CF4-01F42DD59965")>
Public Interface IDeckLinkVideoInputFrame_v7_6
    Inherits IDeckLinkVideoFrame_v7_6
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetFlags() As _BMDFrameFlags
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetBytes(<Out> ByRef buffer As IntPtr)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetTimecode(format As _BMDTimecodeFormat, <Out> <MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode_v7_6)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetAncillaryData(<Out> <MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetStreamTime(<Out> ByRef frameTime As Long, <Out> ByRef frameDuration As Long, timeScale As Long)
    ''' <summary>
    ''' timeScale comes first here but last in GetStreamTime. Every argument is Long, so a call
    ''' written in the wrong order still compiles and silently mixes up the values.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetHardwareReferenceTimestamp(timeScale As Long, <Out> ByRef frameTime As Long, <Out> ByRef frameDuration As Long)
End Interface
#End Region
#Region " interface IDeckLinkVideoInputFrame "
''' <summary>
''' The Guid differs from every versioned input frame, so a native object that answers only an older
''' GUID fails this cast.
''' </summary>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("05CFE374-537C-4094-9A57-680525118F44")>
Public Interface IDeckLinkVideoInputFrame
    Inherits IDeckLinkVideoFrame
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetWidth() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetHeight() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetRowBytes() As Integer
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Overloads Function GetFlags() As _BMDFrameFlags
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetBytes(<Out> ByRef buffer As IntPtr)
    ''' <summary>
    ''' &lt;[In]&gt; is the default for ByVal parameters and changes no marshalling. This version
    ''' returns IDeckLinkTimecode, not the _v7_6 timecode interface.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetTimecode(<[In]> format As _BMDTimecodeFormat, <Out> <MarshalAs(UnmanagedType.Interface)> ByRef timecode As IDeckLinkTimecode)
    <MethodImpl(MethodImplOptions.InternalCall)> Overloads Sub GetAncillaryData(<Out> <MarshalAs(UnmanagedType.Interface)> ByRef ancillary As IDeckLinkVideoFrameAncillary)
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetStreamTime(<Out> ByRef frameTime As Long, <Out> ByRef frameDuration As Long, <[In]> timeScale As Long)
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetHardwareReferenceTimestamp(<[In]> timeScale As Long, <Out> ByRef frameTime As Long, <Out> ByRef frameDuration As Long)
End Interface
#End Region
#Region " interface IDeckLinkVideoFrameAncillary "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("732E723C-D1A4-4E29-9E8E-4A88797A0004")>
Public Interface IDeckLinkVideoFrameAncillary
    ''' <summary>
    ''' lineNumber is unsigned, so a negative value cannot be passed. A failing HRESULT raises
    ''' COMException, so code that probes several lines needs to catch it.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetBufferForVerticalBlankingLine(<[In]> lineNumber As UInteger, <Out> ByRef buffer As IntPtr)
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetPixelFormat() As _BMDPixelFormat
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function GetDisplayMode() As _BMDDisplayMode
End Interface
#End Region
#Region " interface IDeckLinkVideoFrame3DExtensions "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("DA0F7E4A-EDC7-48A8-9CDD-2DB51C729CD7")>
Public Interface IDeckLinkVideoFrame3DExtensions
    ''' <summary>
    ''' The square brackets only escape the identifiers; they do not alter the slot order.
    ''' </summary>
    <PreserveSig, MethodImpl(MethodImplOptions.InternalCall)> Function [Get3DPackingFormat]() As _BMDVideo3DPackingFormat
    <MethodImpl(MethodImplOptions.InternalCall)> Sub [GetFrameForRightEye](<Out> <MarshalAs(UnmanagedType.Interface)> ByRef rightEyeFrame As IDeckLinkVideoFrame)
End Interface
#End Region

#Region " interface IDeckLinkVideoOutputCallback_v7_1 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("EBD01AFA-E4B0-49C6-A01D-EDB9D1B55FD9")>
Public Interface IDeckLinkVideoOutputCallback_v7_1
    ''' <summary>
    ''' Managed code implements these callbacks and the native side calls them through a
    ''' COM-callable wrapper. An exception leaving ScheduledFrameCompleted returns to the native
    ''' caller as a failing HRESULT rather than propagating in managed code.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub ScheduledFrameCompleted(<[In]> <MarshalAs(UnmanagedType.Interface)> completedFrame As IDeckLinkVideoFrame_v7_1, <[In]> result As _BMDOutputFrameCompletionResult)
End Interface
#End Region
#Region " interface IDeckLinkVideoOutputCallback_v7_6 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("E763A626-4A3C-49D1-BF13-E7AD3692AE52")>
Public Interface IDeckLinkVideoOutputCallback_v7_6
    ''' <summary>
    ''' Adds ScheduledPlaybackHasStopped as the second slot, so an implementing class must provide
    ''' both methods.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub ScheduledFrameCompleted(<[In]> <MarshalAs(UnmanagedType.Interface)> completedFrame As IDeckLinkVideoFrame_v7_6, <[In]> result As _BMDOutputFrameCompletionResult)
    <MethodImpl(MethodImplOptions.InternalCall)> Sub ScheduledPlaybackHasStopped()
End Interface
#End Region
#Region " interface IDeckLinkVideoOutputCallback "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("20AA5225-1958-47CB-820B-80A8D521A6EE")>
Public Interface IDeckLinkVideoOutputCallback
	''' <summary>
	''' Differs from the _v7_6 callback in its frame type and Guid, so one class can implement both
	''' interfaces to serve either version.
	''' </summary>
	<MethodImpl(MethodImplOptions.InternalCall)> Sub ScheduledFrameCompleted(<[In]> <MarshalAs(UnmanagedType.Interface)> completedFrame As IDeckLinkVideoFrame, <[In]> result As _BMDOutputFrameCompletionResult)
	<MethodImpl(MethodImplOptions.InternalCall)> Sub ScheduledPlaybackHasStopped()
End Interface
#End Region
#Region " Interface IDeckLink_v8_0 "
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("62BFF75D-6569-4E55-8D4D-66AA03829ABC")>
Public Interface IDeckLink_v8_0
    ''' <summary>
    ''' BStr marshalling converts the native string to a managed String and frees the BSTR, so the
    ''' caller has nothing to release. Because this is the only member declared, only the first slot
    ''' after IUnknown is reachable through this view.
    ''' </summary>
    <MethodImpl(MethodImplOptions.InternalCall)> Sub GetModelName(<MarshalAs(UnmanagedType.BStr)> <Out> ByRef modelName As String)
End Interface
#End Region
