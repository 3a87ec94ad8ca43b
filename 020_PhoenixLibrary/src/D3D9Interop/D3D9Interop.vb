' Declares the COM interop types needed to reach Direct3D 9 from managed code: a device manager
' that hands out device handles and locks devices, and a surface whose pixels can be locked for
' CPU access. PreserveSig makes the methods return raw HRESULT values as Integer instead of
' throwing, so callers must check them. LockRect fills a D3DLOCKED_RECT with the row pitch and a
' pointer to the pixels, and UnlockRect must follow.
Imports System.Runtime.InteropServices
Imports System.Security

Namespace D3D9Interop
    
''' <summary>
''' Filled by LockRect: Pitch is the byte distance between row starts, which can exceed the visible
''' row width, and pBits points at the first row.
''' </summary>
Public Structure D3DLOCKED_RECT
	Public Pitch As Integer
	Public pBits As IntPtr
End Structure

<Guid("a0cade0f-06d5-4cf4-a1c7-f3cdd725aa75"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), ComImport(), SuppressUnmanagedCodeSecurity()>
Public Interface IDirect3DDeviceManager9
    <PreserveSig()> Function ResetDevice(<[In]> ByVal pDevice As IntPtr, <[In]> ByVal resetToken As UInteger) As Integer
    <PreserveSig()> Function OpenDeviceHandle(ByRef hDevice As IntPtr) As Integer
    <PreserveSig()> Function CloseDeviceHandle(ByVal hDevice As IntPtr) As Integer
    <PreserveSig()> Function TestDevice(ByVal hDevice As IntPtr) As Integer
    <PreserveSig()> Function LockDevice(ByVal hDevice As IntPtr, ByRef ppDevice As IntPtr, ByVal fBlock As Boolean) As Integer
    <PreserveSig()> Function UnlockDevice(ByVal hDevice As IntPtr, ByVal fSaveState As Boolean) As Integer
    <PreserveSig()> Function GetVideoService(ByVal hDevice As IntPtr, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppService As Object) As Integer
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0CFBAF3A-9FF6-429a-99B3-A2796AF8B89B"), ComImport(), SuppressUnmanagedCodeSecurity()>
Public Interface IDirect3DSurface9
    ''' <summary>
    ''' These parameterless placeholders keep the vtable slots in declaration order, so LockRect and
    ''' UnlockRect map to the right native entries; removing or reordering any of them shifts every
    ''' later call.
    ''' </summary>
    Sub GetDevice()
    Sub SetPrivateData()
    Sub GetPrivateData()
    Sub FreePrivateData()
    Sub SetPriority()
    Sub GetPriority()
    Sub PreLoad()
    Sub GetResourceType()
    Sub GetContainer()
    Sub GetDesc()
    <PreserveSig()> Function LockRect(ByRef pLockedRect As D3DLOCKED_RECT, ByVal pRect As IntPtr, ByVal Flags As UInteger) As Integer
    <PreserveSig()> Function UnlockRect() As Integer
    Sub GetDC()
    Sub ReleaseDC()
End Interface

End Namespace
