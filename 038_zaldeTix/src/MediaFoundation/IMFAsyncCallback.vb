' Declares the Media Foundation asynchronous-callback and result interfaces, plus two
' counted-array structures. Native code calls GetParameters to learn the callback's flags and
' queue, then calls Invoke with an IMFAsyncResult whose status and object describe the finished
' operation.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace MediaFoundation

<StructLayout(LayoutKind.Sequential)>
Public Structure CALPWstr
    Public cElems As Integer
    Public pElems As IntPtr
End Structure

''' <summary>
''' cbSize gives the byte length of the data that pBlobData points to.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure Blob
    Public cbSize As Integer
    Public pBlobData As IntPtr
End Structure

<ComImport(),
Guid("A27003CF-2354-4F2A-8D6A-AB7CFF15437E"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
SuppressUnmanagedCodeSecurity()>
Public Interface IMFAsyncCallback
    <PreserveSig()>
    Function GetParameters(<Out()> ByRef pdwFlags As MFASync, <Out()> ByRef pdwQueue As MFAsyncCallbackQueue) As Integer

    <PreserveSig()>
    Function Invoke(<[In], MarshalAs(UnmanagedType.Interface)> ByVal pAsyncResult As IMFAsyncResult) As Integer

End Interface

' Inferfaces
<ComImport(),
Guid("AC6B7889-0740-4D51-8619-905994A55CC6"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown),
SuppressUnmanagedCodeSecurity()>
Public Interface IMFAsyncResult
    <PreserveSig()>
    Function GetState(<Out(), MarshalAs(UnmanagedType.IUnknown)> ByRef ppunkState As Object) As Integer

    ''' <summary>
    ''' The finished operation's HRESULT is the return value itself, not an out parameter.
    ''' </summary>
    <PreserveSig()>
    Function GetStatus() As Integer

    <PreserveSig()>
    Function SetStatus(<[In](), MarshalAs(UnmanagedType.Error)> ByVal hrStatus As Integer) As Integer

    <PreserveSig()>
    Function GetObject(<Out(), MarshalAs(UnmanagedType.Interface)> ByRef ppObject As Object) As Integer

    ''' <summary>
    ''' The state pointer comes back without an added reference, so callers must not release it.
    ''' </summary>
    <PreserveSig()>
    Function GetStateNoAddRef() As IntPtr
End Interface

End Namespace
