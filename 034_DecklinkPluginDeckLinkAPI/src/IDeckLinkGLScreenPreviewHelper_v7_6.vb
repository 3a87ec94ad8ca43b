Imports System.Runtime.InteropServices

#If Not __MonoCS__ Then

''' <summary>
''' Older helper without Set3DPreviewFormat. Its own GUID keeps it apart from
''' IDeckLinkGLScreenPreviewHelper.
''' </summary>
<ComImport(), Guid("BA575CD9-A15E-497B-B2C2-F9AFE7BE4EBA"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IDeckLinkGLScreenPreviewHelper_v7_6
    ' Initialize GL state (do not call if host application is using GL3.2 Core Profile)
    Sub InitializeGL()
    ' Call the following two methods upon corresponding GL commands
    Sub PaintGL()
    Sub SetFrame(<[In], MarshalAs(UnmanagedType.[Interface])> ByVal theFrame As DeckLinkAPI.IDeckLinkVideoFrame_v7_6)
End Interface

#End If
