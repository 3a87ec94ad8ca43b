' Declares a COM interface over a native brush; calls reach the native object through vtable slots
' taken in declaration order after the IUnknown methods, so reordering members changes which
' native method runs.
Imports System.Runtime.InteropServices

<InterfaceType(
ComInterfaceType.InterfaceIsIUnknown), Guid("2cd906a8-12e2-11dc-9fed-001143a055f9")>
Public Interface ID2D1Brush
    ''' <summary>
    ''' PreserveSig keeps the native signature. The native method returns no value.
    ''' </summary>
    <PreserveSig()> Sub GetFactory(ByRef factory As ID2D1Factory1)
    <PreserveSig()> Sub SetOpacity(ByVal opacity As Single)
    <PreserveSig()> Sub SetTransform(ByRef transform As D2D1_MATRIX_3X2_F)
    ''' <summary>
    ''' With PreserveSig, the native return comes back directly as a Single rather than being
    ''' treated as an HRESULT.
    ''' </summary>
    <PreserveSig()> Function GetOpacity() As Single
    <PreserveSig()> Sub GetTransform(ByRef transform As D2D1_MATRIX_3X2_F)
    <PreserveSig()> Sub SetStartPoint(ByVal startPoint As D2D1_POINT_2F)
    <PreserveSig()> Sub SetEndPoint(ByVal startPoint As D2D1_POINT_2F)
End Interface
