Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then
''' <summary>
''' Binds to a native COM interface by GUID; being IUnknown-based, declaration order sets vtable
''' slots, and the block compiles only without __MonoCS__.
''' </summary>
<ComImport(), Guid("455D741F-1779-4800-86F5-0B5D13D79751"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IDeckLinkDisplayModeIterator_v7_6
''' <summary>
''' Yields IDeckLinkDisplayMode_v7_6, which adds GetFieldDominance.
''' </summary>
Sub [Next](<Out(), MarshalAs(UnmanagedType.Interface)> ByRef deckLinkDisplayMode As IDeckLinkDisplayMode_v7_6)
End Interface

#End If
