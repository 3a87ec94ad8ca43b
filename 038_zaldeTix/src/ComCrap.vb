' Declares COM interop views of Direct3D 11 video, DXGI surface, Direct3D 9 texture and device,
' and Media Foundation device-manager and buffer interfaces, so managed code can call them through
' their native vtables. Interop binds these methods by declaration position after IUnknown, so the
' parameterless functions only reserve slots that put the later, fully typed methods at the right
' offsets. Every method uses PreserveSig, so failures come back as HRESULT integers that callers
' must check, not as exceptions. Interface pointers returned as IntPtr carry a COM reference the
' caller must release.
Imports System.Runtime.InteropServices

''' <summary>
''' Calls go by slot position, so removing or reordering a stub such as CreateAuthenticatedChannel
''' shifts every later method and would call the wrong native function.
''' </summary>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown), Guid("10EC4D5B-975A-4689-B9E4-D0AAC30FE333")>
Public Interface ID3D11VideoDevice
    
    <PreserveSig>
    Function CreateVideoDecoder(ByVal pVideoDesc As IntPtr, ByVal pConfig As IntPtr, ByRef ppDecoder As IntPtr) As Integer
    ''' <summary>
    ''' The processor comes back as an untyped IUnknown wrapper, so callers cast it to whatever
    ''' interface they declared for it.
    ''' </summary>
    <PreserveSig>
    Function CreateVideoProcessor(ByVal pEnum As ID3D11VideoProcessorEnumerator, ByVal RateConversionIndex As UInt32, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppVideoProcessor As Object) As Integer
    <PreserveSig>
    Function CreateAuthenticatedChannel() As Integer
    <PreserveSig>
    Function CreateCryptoSession() As Integer
    <PreserveSig>
    Function CreateVideoDecoderOutputView() As Integer
    ''' <summary>
    ''' pResource is a raw texture pointer, not a wrapper; the description is passed ByRef so native
    ''' code receives a pointer to the structure.
    ''' </summary>
    <PreserveSig>
    Function CreateVideoProcessorInputView(ByVal pResource As IntPtr, ByVal pEnum As ID3D11VideoProcessorEnumerator, ByRef pDesc As D3D11_VIDEO_PROCESSOR_INPUT_VIEW_DESC, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppVPIView As Object) As Integer
    <PreserveSig>
    Function CreateVideoProcessorOutputView(ByVal pResource As IntPtr, ByVal pEnum As ID3D11VideoProcessorEnumerator, ByRef pDesc As D3D11_VIDEO_PROCESSOR_OUTPUT_VIEW_DESC, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppVPOView As Object) As Integer
    <PreserveSig>
    Function CreateVideoProcessorEnumerator(ByRef pDesc As D3D11_VIDEO_PROCESSOR_CONTENT_DESC, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppEnum As Object) As Integer
    
End Interface

''' <summary>
''' Map and Unmap are the only typed methods; the six stubs before them keep Map at its native
''' offset.
''' </summary>
<ComImport, Guid("cafcb56c-6ac3-4889-bf47-9e23bbd260ec"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> 
Public Interface IDXGISurface
    <PreserveSig>
    Function SetPrivateData() As Integer

    <PreserveSig>
    Function SetPrivateDataInterface() As Integer
    <PreserveSig>
    Function GetPrivateData() As Integer
    <PreserveSig>
    Function GetParent() As Integer
    <PreserveSig>
    Function GetDevice() As Integer
    <PreserveSig>
    Function GetDesc() As Integer
    ''' <summary>
    ''' A successful Map must be paired with Unmap, and the mapped rectangle's data pointer is only
    ''' valid between the two calls.
    ''' </summary>
    <PreserveSig>
    Function Map(ByRef pLockedRect As DXGI_MAPPED_RECT, MapFlags As DXGI_MAP) As Integer
    <PreserveSig>
    Function Unmap() As Integer

    
End Interface


<ComImport, Guid("85C31227-3DE5-4f00-9B3A-F11AC38C18B5"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> 
Public Interface IDirect3DTexture9
    <PreserveSig>
    Function GetDevice() As Integer

    <PreserveSig>
    Function SetPrivateData() As Integer
    <PreserveSig>
    Function GetPrivateData() As Integer
    <PreserveSig>
    Function FreePrivateData() As Integer
    <PreserveSig>
    Function SetPriority() As Integer
    <PreserveSig>
    Function GetPriority() As Integer
    <PreserveSig>
    Function PreLoad() As Integer
    <PreserveSig>
    Function GetResourceType() As Integer
    <PreserveSig>
    Function SetLOD() As Integer
    <PreserveSig>
    Function GetLOD() As Integer
    <PreserveSig>
    Function GetLevelCount() As Integer
    <PreserveSig>
    Function SetAutoGenFilterType() As Integer
    <PreserveSig>
    Function GetAutoGenFilterType() As Integer
    <PreserveSig>
    Function GenerateMipSubLevels() As Integer
    <PreserveSig>
    Function GetLevelDesc() As Integer
    ''' <summary>
    ''' ppSurfaceLevel receives a referenced surface pointer, which the caller releases with
    ''' Marshal.Release; level 0 is the full-size top level.
    ''' </summary>
    <PreserveSig>
    Function GetSurfaceLevel(ByVal level As UInt32, ByRef ppSurfaceLevel As IntPtr) As Integer
    
End Interface


''' <summary>
''' Twenty stubs precede CreateTexture, the only method with a real signature, so its slot lines up
''' with the native one.
''' </summary>
<ComImport,Guid("D0223B96-BF7A-43fd-92BD-A43B0D82B9EB"),InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDirect3DDevice9
    <PreserveSig>
    Function TestCooperativeLevel() as Integer
    <PreserveSig>
    Function GetAvailableTextureMem() as Integer
    <PreserveSig>
    Function EvictManagedResources() as Integer
    <PreserveSig>
    Function GetDirect3D() as Integer
    <PreserveSig>
    Function GetDeviceCaps() as Integer
    <PreserveSig>
    Function GetDisplayMode() as Integer
    <PreserveSig>
    Function GetCreationParameters() as Integer
    <PreserveSig>
    Function SetCursorProperties() as Integer
    <PreserveSig>
    Function SetCursorPosition() as Integer
    <PreserveSig>
    Function ShowCursor() as Integer
    <PreserveSig>
    Function CreateAdditionalSwapChain() as Integer
    <PreserveSig>
    Function GetSwapChain() as Integer
    <PreserveSig>
    Function GetNumberOfSwapChains() as Integer
    <PreserveSig>
    Function [Reset]() as Integer
    <PreserveSig>
    Function [Present]() as Integer
    <PreserveSig>
    Function GetBackBuffer() as Integer
    <PreserveSig>
    Function GetRasterStatus() as Integer
    <PreserveSig>
    Function SetDialogBoxMode() as Integer
    <PreserveSig>
    Function SetGammaRamp() as Integer
    <PreserveSig>
    Function GetGammaRamp() as Integer
    ''' <summary>
    ''' pSharedHandle is passed by reference, so native code can both read and write the caller's
    ''' handle variable; the texture itself comes back as a typed wrapper.
    ''' </summary>
    <PreserveSig>
    Function CreateTexture(
        ByVal width As UInteger, 
        ByVal height As UInteger, 
        ByVal levels As UInteger, 
        ByVal usage As UInteger, 
        ByVal format As D3DFORMAT, 
        ByVal pool As D3DPOOL, 
        ByRef ppTexture As IDirect3DTexture9,
        ByRef pSharedHandle As IntPtr) as Integer
    
End Interface

''' <summary>
''' The reset token must be the one the manager was created with, or ResetDevice fails.
''' </summary>
<ComImport, Guid("a0cade0f-06d5-4cf4-a1c7-f3cdd725aa75"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDirect3DDeviceManager9

    <PreserveSig>
    Function ResetDevice(<[In]> ByVal pDevice As IntPtr, <[In]> ByVal resetToken As UInteger) As Integer

    <PreserveSig>
    Function OpenDeviceHandle(ByRef phDevice As IntPtr) As Integer

    
End Interface

''' <summary>
''' A caller opens a handle, locks it to get the device, unlocks it and finally closes it; between
''' LockDevice and UnlockDevice the device is held for that caller.
''' </summary>
<ComImport,Guid("eb533d5d-2db6-40f8-97a9-494692014f07"),InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IMFDXGIDeviceManager
    <PreserveSig>
    Function CloseDeviceHandle(ByVal hDevice As IntPtr) As Integer
    <PreserveSig>
    Function GetVideoService(ByVal hDevice As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid, ByRef ppService As IntPtr) As Integer
    ''' <summary>
    ''' fBlock is a Win32 BOOL: nonzero waits until another holder unlocks, zero returns at once
    ''' with an error instead.
    ''' </summary>
    <PreserveSig>
    Function LockDevice(ByVal hDevice As IntPtr, <MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid, ByRef ppUnkDevice As IntPtr, ByVal fBlock As Integer) As Integer
    <PreserveSig>
    Function OpenDeviceHandle(ByRef phDevice As IntPtr) As Integer
    <PreserveSig>
    Function ResetDevice(ByVal dev As IntPtr, ByVal resetToken As UInteger) As Integer
    <PreserveSig>
    Function TestDevice(ByVal hDevice As IntPtr) As Integer
    <PreserveSig>
    Function UnlockDevice(ByVal hDevice As IntPtr, ByVal fSaveState As Integer) As Integer
    
End Interface

''' <summary>
''' GetResource returns the underlying DXGI resource for the requested interface ID as a referenced
''' IntPtr that the caller releases.
''' </summary>
<ComImport,Guid("e7174cfa-1c9e-48b1-8866-626226bfc258"),InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IMFDXGIBuffer
    <PreserveSig>
    Function GetResource(<[In]> <MarshalAs(UnmanagedType.LPStruct)> riid As Guid, ByRef ppvObject As IntPtr) As Integer
End Interface
