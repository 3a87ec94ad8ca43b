Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then
<ComImport(), Guid("B28131B6-59AC-4857-B5AC-CD75D5883E2F"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDisplayModeIterator_v7_1
Sub [Next](<Out(), MarshalAs(UnmanagedType.Interface)> ByRef deckLinkDisplayMode As IDeckLinkDisplayMode_v7_1)
End Interface

''' <summary>
''' frameDuration divided by timeScale gives seconds per frame. For example, 1001 and 30000 give
''' about 33.4 ms, or 29.97 frames per second.
''' </summary>
<ComImport(),  Guid("87451E84-2B7E-439E-A629-4393EA4A8550"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDisplayMode_v7_6
	' Get the name of the mode, or the empty string if no description is available
	Sub GetName(<Out(), MarshalAs(UnmanagedType.BStr)> ByRef name As String)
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
	Sub GetFrameRate(<Out()> ByRef frameDuration As Long, <Out()> ByRef timeScale As Long)
	''' <summary>
	''' Appended after GetFrameRate, and the v7_1 mode has no such slot.
	''' </summary>
	<PreserveSig()> _
	Function GetFieldDominance() As _BMDFieldDominance
End Interface

#End If
