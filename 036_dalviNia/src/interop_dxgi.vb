' Declares COM interop interfaces for DXGI objects so that the runtime calls each native method by
' its vtable position.
Imports System.Runtime.InteropServices

''' <summary>
''' InterfaceIsIUnknown places the declared members directly after IUnknown's three slots, so the
''' declaration order fixes which native slot each call reaches.
''' </summary>
<Guid("aec22fb8-76f3-4639-9be0-28eb43a67a2e")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIObject

    ''' <summary>
    ''' PreserveSig returns the native HRESULT as the Integer result instead of turning failures
    ''' into exceptions.
    ''' </summary>
    <PreserveSig>
    Function SetPrivateData() As Integer
    <PreserveSig>
    Function SetPrivateDataInterface() As Integer
    <PreserveSig>
    Function GetPrivateData() As Integer
    <PreserveSig>
    Function SetParent() As Integer

End Interface   '// Must be kept in sync with IDXGIObject of dxgi.h

''' <summary>
''' The four IDXGIObject methods are repeated first because interop interfaces do not inherit base
''' vtable slots; this keeps GetDesc at slot 7.
''' </summary>
<Guid("ae02eedb-c735-4690-8d52-5a8dc20213aa")>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIOutput

    '// Must be kept in sync with IDXGIOutput of dxgi.h
    <PreserveSig>
    Function SetPrivateData() As Integer
    <PreserveSig>
    Function SetPrivateDataInterface() As Integer
    <PreserveSig>
    Function GetPrivateData() As Integer
    <PreserveSig>
    Function SetParent() As Integer
    <PreserveSig>
    Function GetDesc(ByRef pDesc As DXGI_OUTPUT_DESC) As Integer
    ''' <summary>
    ''' Parameterless entries still take up one slot each, which keeps later members such as
    ''' WaitForVBlank at their native positions.
    ''' </summary>
    <PreserveSig>
    Function GetDisplayModeList() As Integer 'Not implemented
    <PreserveSig>
    Function FindClosestMatchingMode(ByRef pModeToMatch As DXGI_MODE_DESC, ByRef pClosestMatch As DXGI_MODE_DESC, ByRef pConcernedDevice As IntPtr) As Integer

    <PreserveSig>
    Function WaitForVBlank() As Integer

    <PreserveSig>
    Function TakeOwnership(ByRef pDevice As IntPtr, Exclusive As Boolean) As Integer
    <PreserveSig>
    Function ReleaseOwnership() As Integer
    <PreserveSig>
    Function GetGammaControlCapabilities() As Integer 'Not implemented
    <PreserveSig>
    Function SetGammaControl() As Integer 'Not implemented
    <PreserveSig>
    Function GetGammaControl() As Integer 'Not implemented
    <PreserveSig>
    Function SetDisplaySurface() As Integer 'Not implemented
    <PreserveSig>
    Function SetDisplaySurfaceData() As Integer 'Not implemented
    <PreserveSig>
    Function GetFrameStatistics() As Integer 'Not implemented
End Interface
