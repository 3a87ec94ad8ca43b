' Declares the COM slots of a Direct2D path geometry, so managed code can measure the geometry and
' open a sink that writes its figures. Calls dispatch by slot position, so the declaration order
' must match the native order exactly. Because of PreserveSig, each method returns its HRESULT as
' an Int32 that the caller has to test.
Imports System.Runtime.InteropServices

<ComImport(), Guid("2cd906a5-12e2-11dc-9fed-001143a055f9"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1PathGeometry
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Int32 'ID2D1Factory1
    ''' <summary>
    ''' The transform goes as a raw pointer, so the caller owns the matrix memory, and the callee
    ''' fills the bounds structure.
    ''' </summary>
    <PreserveSig()> Function GetBounds(ByVal worldTransform As IntPtr, ByRef bounds As D2D1_RECT_F) As Int32 'D2D1_RECT_F
    <PreserveSig()> Function GetWidenedBounds(ByVal strokeWidth As Single,
                              ByVal strokeStyle As ID2D1StrokeStyle,
                              ByVal worldTransform As IntPtr,
                              ByVal flatteningTolerance As Single,
                              ByRef bounds As D2D1_RECT_F) As Int32 'D2D1_RECT_F
    <PreserveSig()> Function StrokeContainsPoint() As Int32 'ID2D1StrokeStyle 
    <PreserveSig()> Function FillContainsPoint() As Int32
    <PreserveSig()> Function CompareWithGeometry() As Int32 'ID2D1Geometry
    <PreserveSig()> Function Simplify() As Int32
    <PreserveSig()> Function Tessellate() As Int32 'ID2D1TessellationSink
    <PreserveSig()> Function CombineWithGeometry() As Int32 'ID2D1Geometry
    <PreserveSig()> Function Outline() As Int32 'ID2D1SimplifiedGeometrySink
    <PreserveSig()> Function ComputeArea() As Int32
    <PreserveSig()> Function ComputeLength() As Int32
    <PreserveSig()> Function ComputePointAtLength() As Int32
    <PreserveSig()> Function Widen() As Int32
    ''' <summary>
    ''' Hands back a sink through which figures are written; the sink is closed before the geometry
    ''' is drawn or measured.
    ''' </summary>
    <PreserveSig()> Function Open(ByRef geometrySink As ID2D1GeometrySink) As Int32 'ID2D1GeometrySink
End Interface
