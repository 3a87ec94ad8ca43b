' Declares the COM sink that receives a geometry as figures made of lines and Bézier segments.
' Calls follow a fixed order: fill mode and segment flags first, then BeginFigure, segments and
' EndFigure for each figure, and Close last, whose HRESULT reports the outcome.
Imports System.Runtime.InteropServices

<ComImport(), Guid("2cd9069e-12e2-11dc-9fed-001143a055f9"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1SimplifiedGeometrySink
    <PreserveSig()> Sub SetFillMode(ByVal fillMode As D2D1_FILL_MODE)
    <PreserveSig()> Sub SetSegmentFlags(ByVal vertexFlags As D2D1_PATH_SEGMENT)
    <PreserveSig()> Sub BeginFigure(ByVal startPoint As D2D1_POINT_2F, ByVal figureBegin As D2D1_FIGURE_BEGIN)
    ''' <summary>
    ''' SizeParamIndex 1 ties the array to pointsCount; for three points, pass a three-element array
    ''' and a count of 3, and never a count above the array length.
    ''' </summary>
    <PreserveSig()> Sub AddLines(<[In](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> _
                 ByVal points As D2D1_POINT_2F(), _
                 ByVal pointsCount As UInt32)
    <PreserveSig()> Sub AddBeziers(<[In](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> _
                   ByVal beziers As D2D1_BEZIER_SEGMENT(), _
                   ByVal beziersCount As UInt32)
    <PreserveSig()> Sub EndFigure(ByVal figureEnd As D2D1_FIGURE_END)
    <PreserveSig()> Function Close() As Int32
End Interface
