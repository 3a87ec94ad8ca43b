' Declares a COM device interface; PreserveSig makes both methods return the native HRESULT as an
' Integer, which callers must check themselves.
Imports System.Runtime.InteropServices

<InterfaceType(
ComInterfaceType.InterfaceIsIUnknown), Guid("47dd575d-ac05-4cdd-8049-9b02cd16f44c")>
Public Interface ID2D1Device

    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
    <PreserveSig()> Function CreateDeviceContext(
    ByVal options As D2D1_DEVICE_CONTEXT_OPTIONS,
    ByRef deviceContext As ID2D1DeviceContext) As Integer

End Interface
