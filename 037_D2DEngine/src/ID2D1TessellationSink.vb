Imports System.Runtime.InteropServices

''' <summary>
''' Declares the COM tessellation sink that Direct2D feeds with batches of triangles through
''' AddTriangles before Close ends the stream.
''' </summary>
<ComImport(), Guid("2cd906c1-12e2-11dc-9fed-001143a055f9"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1TessellationSink
    ''' <summary>
    ''' trianglesCount gives the array length, via SizeParamIndex 1.
    ''' </summary>
    <PreserveSig()> Sub AddTriangles(<[In](), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> _
                 ByVal triangles As D2D1_TRIANGLE(), _
                 ByVal trianglesCount As UInt32)
    ''' <summary>
    ''' PreserveSig makes Close hand back the raw HRESULT instead of throwing on failure.
    ''' </summary>
    <PreserveSig()> Function Close() As Int32
End Interface
