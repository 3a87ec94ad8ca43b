' Declares the COM interfaces that let managed code reach a Direct3D 9 device manager and a
' Direct3D 9 surface, so that a device can be locked and a surface's pixel memory mapped for
' copying. PreserveSig makes the marked methods return their HRESULT as an Integer instead of
' throwing. COM interop binds interface members by their order in the vtable, so members must stay
' in the native order.
Imports System.Runtime.InteropServices
Imports System.Security
Namespace D3D9Interop
<StructLayout(LayoutKind.Sequential)> _
Public Structure D3DLOCKED_RECT
    Public Pitch As Integer
    ''' <summary>
    ''' Points to the first byte of the locked region; Pitch is the byte distance between rows and
    ''' may be larger than the visible row width.
    ''' </summary>
    Public pBits As IntPtr
End Structure

<ComImport(), SuppressUnmanagedCodeSecurity(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("a0cade0f-06d5-4cf4-a1c7-f3cdd725aa75")> _
Public Interface IDirect3DDeviceManager9
    <PreserveSig()> Function ResetDevice(<[In]()> ByVal pDevice As IntPtr, <[In]()> ByVal resetToken As UInteger) As Integer
    <PreserveSig()> Function OpenDeviceHandle(ByRef hDevice As IntPtr) As Integer
    <PreserveSig()> Function CloseDeviceHandle(ByVal hDevice As IntPtr) As Integer
    <PreserveSig()> Function TestDevice(ByVal hDevice As IntPtr) As Integer
    ''' <summary>
    ''' A successful lock returns the device pointer in ppDevice and should be matched by
    ''' UnlockDevice on the same handle.
    ''' </summary>
    <PreserveSig()> Function LockDevice(ByVal hDevice As IntPtr, ByRef ppDevice As IntPtr, ByVal fBlock As Boolean) As Integer
    <PreserveSig()> Function UnlockDevice(ByVal hDevice As IntPtr, ByVal fSaveState As Boolean) As Integer
    <PreserveSig()> Function GetVideoService(ByVal hDevice As IntPtr, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppService As [Object]) As Integer
End Interface

<ComImport(), SuppressUnmanagedCodeSecurity(), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("0CFBAF3A-9FF6-429a-99B3-A2796AF8B89B")> _
Public Interface IDirect3DSurface9
    ' IDirect3DResource9
    Sub GetDevice()
    ''' <summary>
    ''' The parameterless members that are not PreserveSig hold vtable slots in native order, so
    ''' LockRect and UnlockRect resolve to the right entries.
    ''' </summary>
    Sub SetPrivateData()
    Sub GetPrivateData()
    Sub FreePrivateData()
    Sub SetPriority()
    Sub GetPriority()
    Sub PreLoad()
    Sub GetResourceType()

    ' IDirect3DSurface9
    Sub GetContainer()
    Sub GetDesc()
    ''' <summary>
    ''' LockRect fills pLockedRect with the row pitch and the data pointer; the surface stays locked
    ''' until UnlockRect is called.
    ''' </summary>
    <PreserveSig()> Function LockRect(ByRef pLockedRect As D3DLOCKED_RECT, ByVal pRect As IntPtr, ByVal Flags As UInteger) As Integer
    <PreserveSig()> Function UnlockRect() As Integer
    Sub GetDC()
    Sub ReleaseDC()
End Interface
End Namespace
