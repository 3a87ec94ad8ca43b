' Declares two Direct2D COM interfaces for shapes: a geometry, which reports on a shape and writes
' simplified, tessellated or outlined versions into a sink, and a geometry sink, which builds a
' path figure by figure. Both map their methods to native slots by declaration order. A sink is
' used in a set order: the fill mode first, then for each figure BeginFigure, its line or Bezier
' segments and EndFigure, and finally a single Close.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX.Direct2D

#Region "Functions"

''' <summary>
''' GetFactory comes first because the geometry's native base is a resource.
''' </summary>
<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
Guid("2cd906a1-12e2-11dc-9fed-001143a055f9")> _
Public Interface ID2D1Geometry 'no base interface

    <PreserveSig()> _
    Function GetFactory(ByRef factory As ID2D1Factory1) As Integer

    <PreserveSig()> _
    Function GetBounds() As Integer

    <PreserveSig()> _
    Function GetWidenedBounds() As Integer

    <PreserveSig()> _
    Function StrokeContainsPoint() As Integer

    <PreserveSig()> _
    Function FillContainsPoint() As Integer

    <PreserveSig()> _
    Function CompareWithGeometry() As Integer

    ''' <summary>
    ''' worldTransform is an IntPtr so that IntPtr.Zero passes no transform. The result goes into
    ''' geometrySink instead of a return value.
    ''' </summary>
    <PreserveSig()> _
    Function Simplify( _
                ByVal simplificationOption As D2D1_GEOMETRY_SIMPLIFICATION_OPTION, _
                ByVal worldTransform As IntPtr, _
                ByVal flatteningTolerance As Single, _
                ByVal geometrySink As ID2D1SimplifiedGeometrySink _
                ) As Integer

    <PreserveSig()> _
    Function Tessellate( _
                ByVal worldTransform As IntPtr, _
                ByVal flatteningTolerance As Single, _
                ByVal tesselationSink As ID2D1TessellationSink _
                ) As Integer

    <PreserveSig()> _
    Function CombineWithGeometry() As Integer

    <PreserveSig()> _
    Function Outline( _
                ByVal worldTransform As IntPtr, _
                ByVal flatteningTolerance As Single, _
                ByVal geometrySink As ID2D1SimplifiedGeometrySink _
                ) As Integer

    <PreserveSig()> _
    Function ComputeArea() As Integer

    <PreserveSig()> _
    Function ComputeLength() As Integer

    <PreserveSig()> _
    Function ComputePointAtLength() As Integer

    <PreserveSig()> _
    Function Widen() As Integer
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
Guid("2cd9069f-12e2-11dc-9fed-001143a055f9")> _
Public Interface ID2D1GeometrySink 'no base interface

    ''' <summary>
    ''' The first seven methods fill the simplified sink's slots. AddLine is the first method of the
    ''' full sink's own part, so it is declared after Close.
    ''' </summary>
    <PreserveSig()> _
    Sub SetFillMode(ByVal fillMode As D2D1_FILL_MODE)
    <PreserveSig()> _
    Sub SetSegmentFlags(ByVal vertexFlags As D2D1_PATH_SEGMENT)
    <PreserveSig()> _
    Sub BeginFigure(ByVal startPoint As D2D1_POINT_2F, ByVal figureBegin As D2D1_FIGURE_BEGIN)
    ''' <summary>
    ''' SizeParamIndex 1 names pointsCount as the array length; for example, three points are passed
    ''' with a pointsCount of 3.
    ''' </summary>
    <PreserveSig()> _
    Sub AddLines( _
                <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> ByVal points As D2D1_POINT_2F(), _
                ByVal pointsCount As UInt32 _
                )
    <PreserveSig()> _
    Sub AddBeziers( _
                <MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> ByVal beziers As D2D1_BEZIER_SEGMENT(), _
                ByVal beziersCount As UInt32 _
                )
    <PreserveSig()> _
    Sub EndFigure(ByVal figureEnd As D2D1_FIGURE_END)
    ''' <summary>
    ''' Returns an HRESULT; once the sink is closed, no further figures can be added.
    ''' </summary>
    <PreserveSig()> _
    Function Close() As Integer
    <PreserveSig()> _
    Sub AddLine(ByVal point As D2D1_POINT_2F)
End Interface

#End Region
