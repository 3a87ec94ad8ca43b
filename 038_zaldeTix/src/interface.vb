''' <summary>
''' Declares COM interop views of three Direct3D interfaces: the D3D11 device, the device-child base
''' and the D3D10 multithread lock. Each is IUnknown-based with PreserveSig, so calls return the raw
''' HRESULT as Integer instead of throwing. COM dispatch goes by vtable slot, so members must stay
''' in native order. Methods declared without their native parameters only hold a slot, so that
''' CreateTexture2D, OpenSharedResource and GetImmediateContext reach the right entries.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute()> _
<System.Runtime.InteropServices.GuidAttribute("db6f6ddb-ac77-4e88-8253-819df9bbf140")> _
<System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface ID3D11Device
    ''' <summary>
    ''' Slot holder. Reordering, adding or removing any member above a used method shifts every
    ''' later call to the wrong native function.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Function CreateBuffer() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateTexture1D() As Integer
    ''' <summary>
    ''' pDesc is passed by pointer, and IntPtr.Zero for pInitialData creates the texture without
    ''' initial contents. The returned raw pointer carries a COM reference that the receiver must
    ''' release.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Function CreateTexture2D(ByRef pDesc As D3D11_TEXTURE2D_DESC, pInitialData As IntPtr, ByRef ppTexture2D As IntPtr) As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateTexture3D() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateShaderResourceView() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateUnorderedAccessView() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateRenderTargetView() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateDepthStencilView() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateInputLayout() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateVertexShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateGeometryShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateGeometryShaderWithStreamOutput() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreatePixelShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateHullShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateDomainShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateComputeShader() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateClassLinkage() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateBlendState() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateDepthStencilState() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateRasterizerState() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateSamplerState() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateQuery() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreatePredicate() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateCounter() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CreateDeferredContext() As Integer
    ''' <summary>
    ''' LPStruct marshals the Guid as a pointer to the interface ID. The requested interface comes
    ''' back as a raw pointer opened from another device's shared handle.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Function OpenSharedResource(hResource As IntPtr, <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPStruct)> ReturnedInterface As Guid, ByRef ppResource As IntPtr) As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CheckFormatSupport() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CheckMultisampleQualityLevels() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CheckCounterInfo() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CheckCounter() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function CheckFeatureSupport() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetPrivateData() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function SetPrivateData() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function SetPrivateDataInterface() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetFeatureLevel() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetCreationFlags() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetDeviceRemovedReason() As Integer
    ''' <summary>
    ''' Declared as a Sub because the native method returns nothing. The context arrives as a
    ''' runtime-callable wrapper rather than a raw pointer.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Sub GetImmediateContext(ByRef ppImmediateContext As ID3D11DeviceContext)
    ''' <summary>
    ''' Trailing slot holders complete the vtable, although nothing after GetImmediateContext is
    ''' used with real arguments.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Function SetExceptionMode() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetExceptionMode() As Integer
End Interface


''' <summary>
''' Base interface of D3D11 resources and views. Only its first slot is declared with real
''' arguments.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute()> _
<System.Runtime.InteropServices.GuidAttribute("1841e5c8-16b0-489b-bcc8-44cfb0d5deae")> _
<System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface ID3D11DeviceChild
    ''' <summary>
    ''' Returns the owning device as a raw pointer that carries an added reference.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Sub GetDevice(ByRef ppDevice As IntPtr)
    <System.Runtime.InteropServices.PreserveSig()> Function GetPrivateData() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function SetPrivateData() As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function SetPrivateDataInterface() As Integer
End Interface


''' <summary>
''' Device-wide lock used when several threads share one device or context.
''' </summary>
<System.Runtime.InteropServices.ComImportAttribute()> _
<System.Runtime.InteropServices.GuidAttribute("9B7E4E00-342C-4106-A19F-4F2704F689F0")> _
<System.Runtime.InteropServices.InterfaceTypeAttribute(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface ID3D10Multithread
    ''' <summary>
    ''' Enter and Leave must be paired on the same thread.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Sub Enter()
    <System.Runtime.InteropServices.PreserveSig()> Sub Leave()
    ''' <summary>
    ''' bMTProtect is a Win32 BOOL passed as a 4-byte Integer, where nonzero turns protection on;
    ''' the result is the previous setting.
    ''' </summary>
    <System.Runtime.InteropServices.PreserveSig()> Function SetMultithreadProtected(bMTProtect As Integer) As Integer
    <System.Runtime.InteropServices.PreserveSig()> Function GetMultithreadProtected() As Integer
End Interface
