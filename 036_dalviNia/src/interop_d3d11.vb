' DXGI and Direct3D 11 declarations laid out as in dxgi.h, dxgi1_2.h and d3d11.h. Methods bind by
' vtable position, so the parameterless members only hold slots and must stay in order.

<Guid("7b7166ec-21c7-44ae-b21a-c9ae321ae369")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIFactory
    ''' <summary>
    ''' Every member is PreserveSig, so a failing HRESULT comes back as the Integer result and is
    ''' not thrown; callers must test it. The runtime adds the three IUnknown slots itself, and the
    ''' first four members here are the IDXGIObject slots. A member that only holds a slot passes
    ''' none of the arguments its native method expects, so it is not to be called.
    ''' </summary>
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    ''' <summary>
    ''' Adapter indexes count up from 0; the call returns DXGI_ERROR_NOT_FOUND once the index passes
    ''' the last adapter, which ends an enumeration loop.
    ''' </summary>
    <PreserveSig> Function EnumAdapters(Adapter As UInt32, ByRef ppAdapter As IDXGIAdapter) As Integer
    <PreserveSig> Function MakeWindowAssociation() As Integer
    <PreserveSig> Function GetWindowAssociation() As Integer
    <PreserveSig> Function CreateSwapChain() As Integer
    <PreserveSig> Function CreateSoftwareAdapter() As Integer
End Interface

''' <summary>
''' A ComImport interface does not take its base interface's vtable slots through .NET inheritance,
''' so this interface repeats every IDXGIFactory slot before its own two.
''' </summary>
<Guid("770aae78-f26f-4dba-a829-253c83d1b387")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIFactory1
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    <PreserveSig> Function EnumAdapters(Adapter As UInt32, ByRef ppAdapter As IDXGIAdapter) As Integer
    <PreserveSig> Function MakeWindowAssociation() As Integer
    <PreserveSig> Function GetWindowAssociation() As Integer
    <PreserveSig> Function CreateSwapChain() As Integer
    <PreserveSig> Function CreateSoftwareAdapter() As Integer
    ''' <summary>
    ''' EnumAdapters1 hands back IDXGIAdapter1, whose EnumOutputs is typed to give IDXGIOutput1, so
    ''' that path leads to DuplicateOutput.
    ''' </summary>
    <PreserveSig> Function EnumAdapters1(Adapter As UInt32, ByRef ppAdapter As IDXGIAdapter1) As Integer
    ''' <summary>
    ''' Native BOOL result; a Boolean return marshals as a 4-byte value by default. False means the
    ''' set of adapters has changed since this factory was made.
    ''' </summary>
    <PreserveSig> Function IsCurrent() As Boolean
End Interface

<Guid("2411e7e1-12ac-4ccf-bd14-9798e8534dc0")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIAdapter
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    ''' <summary>
    ''' Output indexes also count up from 0 until DXGI_ERROR_NOT_FOUND; an adapter with no monitor
    ''' attached has no outputs.
    ''' </summary>
    <PreserveSig> Function EnumOutputs(Output As UInt32, ByRef ppOutput As IDXGIOutput) As Integer
    <PreserveSig> Function GetDesc(ByRef pDesc As DXGI_ADAPTER_DESC) As Integer
    <PreserveSig> Function CheckInterfaceSupport() As Integer
End Interface

<Guid("29038f61-3839-4626-91fd-086879011a05")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIAdapter1
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    <PreserveSig> Function EnumOutputs(Output As UInt32, ByRef ppOutput As IDXGIOutput1) As Integer
    <PreserveSig> Function GetDesc(ByRef pDesc As DXGI_ADAPTER_DESC) As Integer
    <PreserveSig> Function CheckInterfaceSupport() As Integer
    ''' <summary>
    ''' GetDesc1 only keeps the vtable length; DXGI_ADAPTER_DESC1 is not declared.
    ''' </summary>
    <PreserveSig> Function GetDesc1() As Integer
End Interface

''' <summary>
''' The IDXGIOutput slots come first, GetDesc through GetFrameStatistics, then the three DXGI 1.2
''' additions, so DuplicateOutput lands in the right slot.
''' </summary>
<Guid("00cddea8-939b-4b83-a340-a685226666cc")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIOutput1
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    ''' <summary>
    ''' DesktopCoordinates places the output in the virtual desktop, where its left or top is
    ''' negative for a monitor left of or above the primary one.
    ''' </summary>
    <PreserveSig> Function GetDesc(ByRef pDesc As DXGI_OUTPUT_DESC) As Integer
    <PreserveSig> Function GetDisplayModeList() As Integer
    <PreserveSig> Function FindClosestMatchingMode() As Integer
    <PreserveSig> Function WaitForVBlank() As Integer
    <PreserveSig> Function TakeOwnership() As Integer
    <PreserveSig> Function ReleaseOwnership() As Integer
    <PreserveSig> Function GetGammaControlCapabilities() As Integer
    <PreserveSig> Function SetGammaControl() As Integer
    <PreserveSig> Function GetGammaControl() As Integer
    <PreserveSig> Function SetDisplaySurface() As Integer
    <PreserveSig> Function GetDisplaySurfaceData() As Integer
    <PreserveSig> Function GetFrameStatistics() As Integer
    <PreserveSig> Function GetDisplayModeList1() As Integer
    <PreserveSig> Function FindClosestMatchingMode1() As Integer
    <PreserveSig> Function GetDisplaySurfaceData1() As Integer
    ''' <summary>
    ''' The device passed in must come from the same adapter as this output. The call fails with an
    ''' error HRESULT when duplication is unsupported or not currently available.
    ''' </summary>
    <PreserveSig> Function DuplicateOutput(pDevice As ID3D11Device, ByRef ppOutputDuplication As IDXGIOutputDuplication) As Integer
End Interface

''' <summary>
''' DXGIOutputDuplicationWrapper implements the same members through the vtable.
''' </summary>
<Guid("191cfac3-a341-470d-b26e-a864f428319c")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIOutputDuplication
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function SetParent() As Integer
    ''' <summary>
    ''' The native method returns void, so it is declared as a Sub.
    ''' </summary>
    <PreserveSig> Sub GetDesc(ByRef pDesc As DXGI_OUTDUPL_DESC)
    ''' <summary>
    ''' A successful call must be matched by ReleaseFrame before the next acquire.
    ''' DXGI_ERROR_WAIT_TIMEOUT means no new frame arrived within the timeout, and
    ''' DXGI_ERROR_ACCESS_LOST means the duplication must be created again.
    ''' </summary>
    <PreserveSig> Function AcquireNextFrame(TimeoutInMilliseconds As UInt32, ByRef pFrameInfo As DXGI_OUTDUPL_FRAME_INFO, ByRef ppDesktopResource As ID3D11Texture2D) As Integer
    <PreserveSig> Function GetFrameDirtyRects() As Integer
    <PreserveSig> Function GetFrameMoveRects() As Integer
    <PreserveSig> Function GetFramePointerShape() As Integer
    <PreserveSig> Function MapDesktopSurface(ByRef pLockedRect As IntPtr) As Integer
    <PreserveSig> Function UnMapDesktopSurface() As Integer
    ''' <summary>
    ''' ReleaseFrame gives the frame back to the system; the texture from AcquireNextFrame is not to
    ''' be used after it.
    ''' </summary>
    <PreserveSig> Function ReleaseFrame() As Integer
End Interface

<Guid("035f3ab4-482e-4e50-b41f-8a7f8bd8960b")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIResource
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    <PreserveSig> Function GetDevice() As Integer
    ''' <summary>
    ''' Gives a handle only for a resource created with D3D11_RESOURCE_MISC_SHARED;
    ''' OpenSharedResource on another device turns that handle back into a surface.
    ''' </summary>
    <PreserveSig> Function GetSharedHandle(ByRef pSharedHandle As IntPtr) As Integer
End Interface

<Guid("cafcb56c-6ac3-4889-bf47-9e23bbd260ec")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGISurface
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function GetParent() As Integer
    <PreserveSig> Function GetDevice() As Integer
    <PreserveSig> Function GetDesc(ByRef pDesc As DXGI_SURFACE_DESC) As Integer
End Interface

''' <summary>
''' Declared only up to OpenSharedResource; the slots that follow may be left out, since positions
''' count from the start of the vtable.
''' </summary>
<Guid("db6f6ddb-ac77-4e88-8253-819df9bbf140")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11Device
    <PreserveSig> Function CreateBuffer() As Integer
    <PreserveSig> Function CreateTexture1D() As Integer
    ''' <summary>
    ''' Pass IntPtr.Zero as pInitialData to leave the contents undefined, as a copy target needs.
    ''' </summary>
    <PreserveSig> Function CreateTexture2D(ByRef pDesc As D3D11_TEXTURE2D_DESC, pInitialData As IntPtr, ByRef ppTexture2D As ID3D11Texture2D) As Integer
    <PreserveSig> Function CreateTexture3D() As Integer
    <PreserveSig> Function CreateShaderResourceView() As Integer
    <PreserveSig> Function CreateUnorderedAccessView() As Integer
    <PreserveSig> Function CreateRenderTargetView() As Integer
    <PreserveSig> Function CreateDepthStencilView() As Integer
    <PreserveSig> Function CreateInputLayout() As Integer
    <PreserveSig> Function CreateVertexShader() As Integer
    <PreserveSig> Function CreateGeometryShader() As Integer
    <PreserveSig> Function CreateGeometryShaderWithStreamOutput() As Integer
    <PreserveSig> Function CreatePixelShader() As Integer
    <PreserveSig> Function CreateHullShader() As Integer
    <PreserveSig> Function CreateDomainShader() As Integer
    <PreserveSig> Function CreateComputeShader() As Integer
    <PreserveSig> Function CreateClassLinkage() As Integer
    <PreserveSig> Function CreateBlendState() As Integer
    <PreserveSig> Function CreateDepthStencilState() As Integer
    <PreserveSig> Function CreateRasterizerState() As Integer
    <PreserveSig> Function CreateSamplerState() As Integer
    <PreserveSig> Function CreateQuery() As Integer
    <PreserveSig> Function CreatePredicate() As Integer
    <PreserveSig> Function CreateCounter() As Integer
    <PreserveSig> Function CreateDeferredContext() As Integer
    ''' <summary>
    ''' ReturnedInterface must be the IID of IDXGISurface, because ppResource is marshaled as that
    ''' interface.
    ''' </summary>
    <PreserveSig> Function OpenSharedResource(hResource As IntPtr, ByRef ReturnedInterface As Guid, ByRef ppResource As IDXGISurface) As Integer
End Interface

''' <summary>
''' The first four slots belong to ID3D11DeviceChild, whose GetDevice returns void; the context
''' methods then follow in d3d11.h order through CopyResource.
''' </summary>
<Guid("c0bfa96c-e089-44fb-8eaf-26f8796190da")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11DeviceContext
    <PreserveSig> Sub GetDevice()
    <PreserveSig> Function GetPrivateData() As Integer
    <PreserveSig> Function SetPrivateData() As Integer
    <PreserveSig> Function SetPrivateDataInterface() As Integer
    <PreserveSig> Sub VSSetConstantBuffers()
    <PreserveSig> Sub PSSetShaderResources()
    <PreserveSig> Sub PSSetShader()
    <PreserveSig> Sub PSSetSamplers()
    <PreserveSig> Sub VSSetShader()
    <PreserveSig> Sub DrawIndexed()
    <PreserveSig> Sub Draw()
    ''' <summary>
    ''' To read a staging texture, use D3D11_MAP_READ with MapFlags 0, which waits until the GPU has
    ''' finished writing. Rows are RowPitch bytes apart, which can be more than width times 4, and
    ''' Unmap with the same resource and subresource must follow before the texture is used on the
    ''' GPU again.
    ''' </summary>
    <PreserveSig> Function Map(pResource As ID3D11Texture2D, Subresource As UInt32, MapType As D3D11_MAP, MapFlags As UInt32, ByRef pMappedResource As D3D11_MAPPED_SUBRESOURCE) As Integer
    <PreserveSig> Sub Unmap(pResource As ID3D11Texture2D, Subresource As UInt32)
    <PreserveSig> Sub PSSetConstantBuffers()
    <PreserveSig> Sub IASetInputLayout()
    <PreserveSig> Sub IASetVertexBuffers()
    <PreserveSig> Sub IASetIndexBuffer()
    <PreserveSig> Sub DrawIndexedInstanced()
    <PreserveSig> Sub DrawInstanced()
    <PreserveSig> Sub GSSetConstantBuffers()
    <PreserveSig> Sub GSSetShader()
    <PreserveSig> Sub IASetPrimitiveTopology()
    <PreserveSig> Sub VSSetShaderResources()
    <PreserveSig> Sub VSSetSamplers()
    <PreserveSig> Sub Begin()
    <PreserveSig> Sub [End]()
    <PreserveSig> Function GetData() As Integer
    <PreserveSig> Sub SetPredication()
    <PreserveSig> Sub GSSetShaderResources()
    <PreserveSig> Sub GSSetSamplers()
    <PreserveSig> Sub OMSetRenderTargets()
    <PreserveSig> Sub OMSetRenderTargetsAndUnorderedAccessViews()
    <PreserveSig> Sub OMSetBlendState()
    <PreserveSig> Sub OMSetDepthStencilState()
    <PreserveSig> Sub SOSetTargets()
    <PreserveSig> Sub DrawAuto()
    <PreserveSig> Sub DrawIndexedInstancedIndirect()
    <PreserveSig> Sub DrawInstancedIndirect()
    <PreserveSig> Sub Dispatch()
    <PreserveSig> Sub DispatchIndirect()
    <PreserveSig> Sub RSSetState()
    <PreserveSig> Sub RSSetViewports()
    <PreserveSig> Sub RSSetScissorRects()
    ''' <summary>
    ''' pSrcBox is ByRef, so a box is always passed. Right and bottom are exclusive, and a 2D
    ''' texture needs front 0 and back 1. Example: a 100 by 50 region at (10, 20) is left 10, top
    ''' 20, right 110, bottom 70.
    ''' </summary>
    <PreserveSig> Sub CopySubresourceRegion(pDstResource As ID3D11Texture2D, DstSubresource As UInt32, DstX As UInt32, DstY As UInt32, DstZ As UInt32, pSrcResource As ID3D11Texture2D, SrcSubresource As UInt32, ByRef pSrcBox As D3D11_BOX)
    ''' <summary>
    ''' Source and destination must have the same dimensions and compatible formats.
    ''' </summary>
    <PreserveSig> Sub CopyResource(pDstResource As ID3D11Texture2D, pSrcResource As ID3D11Texture2D)
End Interface

''' <summary>
''' Has no members and serves only as a typed COM pointer passed to Map, Unmap and the copy methods.
''' </summary>
<Guid("6f15aaf2-d208-4e89-9ab4-489535d34f9c")>
<ComImport, InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11Texture2D
End Interface

''' <summary>
''' The Unicode layout gives Description 128 WCHARs inline. The SIZE_T memory fields are UIntPtr so
''' their width follows the process, and the adapter LUID is split into a low and a high part.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure DXGI_ADAPTER_DESC
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)>
    Public Description As String
    Public VendorId As UInt32
    Public DeviceId As UInt32
    Public SubSysId As UInt32
    Public Revision As UInt32
    Public DedicatedVideoMemory As UIntPtr
    Public DedicatedSystemMemory As UIntPtr
    Public SharedSystemMemory As UIntPtr
    Public AdapterLuidLowPart As UInt32
    Public AdapterLuidHighPart As Int32
End Structure

''' <summary>
''' DeviceName is 32 WCHARs inline; AttachedToDesktop is a 4-byte BOOL, nonzero when the output is
''' part of the desktop.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure DXGI_OUTPUT_DESC
    <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)>
    Public DeviceName As String
    Public DesktopCoordinates As RECT
    Public AttachedToDesktop As Int32
    Public Rotation As DXGI_MODE_ROTATION
    Public Monitor As IntPtr
End Structure

''' <summary>
''' Under ROTATE90 or ROTATE270 the duplicated image keeps the output's unrotated orientation, so
''' its width and height are swapped against DesktopCoordinates.
''' </summary>
Public Enum DXGI_MODE_ROTATION
    DXGI_MODE_ROTATION_UNSPECIFIED = 0
    DXGI_MODE_ROTATION_IDENTITY = 1
    DXGI_MODE_ROTATION_ROTATE90 = 2
    DXGI_MODE_ROTATION_ROTATE180 = 3
    DXGI_MODE_ROTATION_ROTATE270 = 4
End Enum

''' <summary>
''' The refresh rate is a fraction; for example 60000 over 1001 gives about 59.94 Hz.
''' ScanlineOrdering and Scaling are native enums, which are 4 bytes, hence Int32.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure DXGI_MODE_DESC
    Public Width As UInt32
    Public Height As UInt32
    Public RefreshRateNumerator As UInt32
    Public RefreshRateDenominator As UInt32
    Public Format As DXGI_FORMAT
    Public ScanlineOrdering As Int32
    Public Scaling As Int32
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure DXGI_OUTDUPL_DESC
    Public ModeDesc As DXGI_MODE_DESC
    Public Rotation As DXGI_MODE_ROTATION
    ''' <summary>
    ''' Nonzero means MapDesktopSurface can read the image directly; otherwise it must go through a
    ''' staging copy.
    ''' </summary>
    Public DesktopImageInSystemMemory As Int32
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure DXGI_OUTDUPL_FRAME_INFO
    ''' <summary>
    ''' LastPresentTime is a performance-counter value, zero when only the pointer changed since the
    ''' last frame; AccumulatedFrames counts the desktop updates folded into this one.
    ''' </summary>
    Public LastPresentTime As Int64
    Public LastMouseUpdateTime As Int64
    Public AccumulatedFrames As UInt32
    Public RectsCoalesced As Int32
    Public ProtectedContentMaskedOut As Int32
    Public PointerPosition As Point
    Public PointerVisible As Int32
    Public TotalMetadataBufferSize As UInt32
    Public PointerShapeBufferSize As UInt32
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure DXGI_SURFACE_DESC
    Public Width As UInt32
    Public Height As UInt32
    Public Format As DXGI_FORMAT
    Public SampleDesc As DXGI_SAMPLE_DESC
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure DXGI_SAMPLE_DESC
    Public Count As UInt32
    Public Quality As UInt32
End Structure

''' <summary>
''' Only the values used here are declared. B8G8R8A8_UNORM is 4 bytes per pixel in B, G, R, A order,
''' the same order as BGRX data.
''' </summary>
Public Enum DXGI_FORMAT
    DXGI_FORMAT_UNKNOWN = 0
    DXGI_FORMAT_B8G8R8A8_UNORM = 87
End Enum

''' <summary>
''' A CPU-readable copy uses Usage STAGING, BindFlags 0, CPUAccessFlags READ, MipLevels 1, ArraySize
''' 1 and a sample Count of 1; a staging texture cannot have bind flags.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure D3D11_TEXTURE2D_DESC
    Public Width As UInt32
    Public Height As UInt32
    Public MipLevels As UInt32
    Public ArraySize As UInt32
    Public Format As DXGI_FORMAT
    Public SampleDesc As DXGI_SAMPLE_DESC
    Public Usage As D3D11_USAGE
    Public BindFlags As UInt32
    Public CPUAccessFlags As UInt32
    Public MiscFlags As UInt32
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure D3D11_BOX
    Public left As UInt32
    Public top As UInt32
    Public front As UInt32
    Public right As UInt32
    Public bottom As UInt32
    Public back As UInt32
End Structure

''' <summary>
''' pData is valid only until Unmap. Pixel (x, y) of a 4-byte format starts at y times RowPitch plus
''' x times 4; with RowPitch 7680, pixel (10, 2) starts at 15400.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure D3D11_MAPPED_SUBRESOURCE
    Public pData As IntPtr
    Public RowPitch As UInt32
    Public DepthPitch As UInt32
End Structure

''' <summary>
''' READ suits staging textures, while WRITE_DISCARD and WRITE_NO_OVERWRITE apply to dynamic
''' resources.
''' </summary>
Public Enum D3D11_MAP
    D3D11_MAP_READ = 1
    D3D11_MAP_WRITE = 2
    D3D11_MAP_READ_WRITE = 3
    D3D11_MAP_WRITE_DISCARD = 4
    D3D11_MAP_WRITE_NO_OVERWRITE = 5
End Enum

Public Enum D3D11_USAGE
    D3D11_USAGE_DEFAULT = 0
    D3D11_USAGE_IMMUTABLE = 1
    D3D11_USAGE_DYNAMIC = 2
    D3D11_USAGE_STAGING = 3
End Enum

''' <summary>
''' CPU access must agree with the usage: READ needs STAGING.
''' </summary>
<Flags>
Public Enum D3D11_CPU_ACCESS_FLAG
    D3D11_CPU_ACCESS_WRITE = &H10000
    D3D11_CPU_ACCESS_READ = &H20000
End Enum

''' <summary>
''' The flags combine with Or and go into BindFlags as a UInt32.
''' </summary>
<Flags>
Public Enum D3D11_BIND_FLAG
    D3D11_BIND_SHADER_RESOURCE = &H8
    D3D11_BIND_RENDER_TARGET = &H20
End Enum

<Flags>
Public Enum D3D11_RESOURCE_MISC_FLAG
    D3D11_RESOURCE_MISC_SHARED = &H2
End Enum

''' <summary>
''' When D3D11CreateDevice receives a specific adapter, the driver type must be UNKNOWN; HARDWARE
''' applies when no adapter is given.
''' </summary>
Public Enum D3D_DRIVER_TYPE
    D3D_DRIVER_TYPE_UNKNOWN = 0
    D3D_DRIVER_TYPE_HARDWARE = 1
    D3D_DRIVER_TYPE_REFERENCE = 2
    D3D_DRIVER_TYPE_NULL = 3
    D3D_DRIVER_TYPE_SOFTWARE = 4
    D3D_DRIVER_TYPE_WARP = 5
End Enum
