' Declares a DirectWrite font face's COM slots, used to map characters to glyph indices and to
' turn a glyph run into outline geometry. Buffers go as raw pointers, so the caller allocates and
' pins them. The order of entries matches native slot order.
Imports System.Runtime.InteropServices

<ComImport(), Guid("5f49804d-7024-4d43-bfa9-d25984f53849"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteFontFace
    <PreserveSig()> Function GetFontFaceType() As Int32 'is enum DWRITE_FONT_FACE_TYPE
    <PreserveSig()> Function GetFiles() As Int32 'is IDWriteFontFile
    <PreserveSig()> Function GetIndex() As UInt32
    <PreserveSig()> Function GetSimulations() As Int32 ' is enum DWRITE_FONT_SIMULATIONS
    <PreserveSig()> Function IsSymbolFont() As Boolean
    ''' <summary>
    ''' The callee writes the metrics into the memory at the pointer, which the caller sizes for a
    ''' DWRITE_FONT_METRICS.
    ''' </summary>
    <PreserveSig()> Sub GetMetrics(ByVal fontFaceMetrix As IntPtr) ' DWRITE_FONT_METRICS
    <PreserveSig()> Function GetGlyphCount() As UInt16
    <PreserveSig()> Function GetDesignGlyphMetrics(ByVal glyphIndices As IntPtr, ByVal glyphCount As UInt32, ByVal glyphMetrics As IntPtr, ByVal isSideways As Boolean) As Int32 ' DWRITE_GLYPH_METRICS
    ''' <summary>
    ''' Reads codePointCount 32-bit code points and writes as many 16-bit glyph indices; for "AB",
    ''' that is two entries in each buffer.
    ''' </summary>
    <PreserveSig()> Function GetGlyphIndices(ByVal codePoints As IntPtr, ByVal codePointCount As UInt32, ByVal glyphIndices As IntPtr) As Int32
    <PreserveSig()> Function TryGetFontTable() As Int32
    <PreserveSig()> Sub ReleaseFontTable()
    ''' <summary>
    ''' Emits glyph outlines into the given sink, such as one from ID2D1PathGeometry.Open;
    ''' isSideways and isRightToLeft are BOOLs, where zero means false.
    ''' </summary>
    <PreserveSig()> Function GetGlyphRunOutline(ByVal emSize As Single, _
                            ByVal glyphIndices As IntPtr, _
                            ByVal glyphAdvances As IntPtr, _
                            ByVal glyphOffsets As IntPtr, _
                            ByVal glyphCount As UInt32, _
                            ByVal isSideways As Int32, _
                            ByVal isRightToLeft As Int32, _
                            ByVal geometrySink As ID2D1GeometrySink) As Int32

End Interface
