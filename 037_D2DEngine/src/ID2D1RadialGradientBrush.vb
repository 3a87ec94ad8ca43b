' Declares a Direct2D radial gradient brush's COM slots in native order, with the base brush
' methods first. These are Subs or plain value returns, so no status code comes back from them.
Imports System.Runtime.InteropServices

<ComImport(), Guid("2cd906a8-12e2-11dc-9fed-001143a055f9"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1RadialGradientBrush
    <PreserveSig()> Sub GetFactory(ByRef factory As ID2D1Factory1) 'ID2D1Factory1

    <PreserveSig()> Sub SetOpacity(opacity As Single)
    ''' <summary>
    ''' ByRef sends the matrix by address, as the native setter expects.
    ''' </summary>
    <PreserveSig()> Sub SetTransform(ByRef transform As D2D1_MATRIX_3X2_F)

    <PreserveSig()> Function GetOpacity() As Single
    <PreserveSig()> Sub GetTransform(ByRef transform As D2D1_MATRIX_3X2_F)
    <PreserveSig()> Sub SetCenter(center As D2D1_POINT_2F)
    <PreserveSig()> Sub SetGradientOriginOffset(gradientOriginOffset As D2D1_POINT_2F)
    <PreserveSig()> Sub SetRadiusX(radiusX As Single)
    <PreserveSig()> Sub SetRadiusY(radiusY As Single)
End Interface
