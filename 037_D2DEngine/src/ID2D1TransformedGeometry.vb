' Declares the COM slots of a Direct2D geometry that wraps another geometry with a transform. It
' shares the base geometry layout of the path geometry interface but has no Open slot. Only slot
' position reaches native code, so entries must stay in this order even where they take no
' parameters.
Imports System.Runtime.InteropServices

<ComImport(), Guid("2cd906bb-12e2-11dc-9fed-001143a055f9"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1TransformedGeometry
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Int32 'ID2D1Factory1
    ''' <summary>
    ''' m is a raw pointer to an extra world transform and r receives the resulting bounds; the
    ''' return value is an HRESULT.
    ''' </summary>
    <PreserveSig()> Function GetBounds(ByVal m As IntPtr, ByRef r As D2D1_RECT_F) As Int32
    <PreserveSig()> Function GetWidenedBounds() As Int32 ' ID2D1StrokeStyle
    <PreserveSig()> Function StrokeContainsPoint() As Int32 ' ID2D1StrokeStyle
    <PreserveSig()> Function FillContainsPoint() As Int32
    <PreserveSig()> Function CompareWithGeometry() As Int32
    <PreserveSig()> Function Simplify() As Int32
    <PreserveSig()> Function Tessellate() As Int32
    <PreserveSig()> Function CombineWithGeometry() As Int32
    <PreserveSig()> Function Outline() As Int32 ' ID2D1SimplifiedGeometrySink
    <PreserveSig()> Function ComputeArea() As Int32
    <PreserveSig()> Function ComputeLength() As Int32
    <PreserveSig()> Function ComputePointAtLength() As Int32
    <PreserveSig()> Function Widen() As Int32
End Interface
