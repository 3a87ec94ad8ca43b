Imports System.Runtime.InteropServices

' Direct2D, DirectWrite and DXGI COM interfaces used by the D2D path, with every slot in SDK
' vtable order. Slots the engine never calls are declared without parameters.

<ComImport(), Guid("65019f75-8da2-497c-b32c-dfa34e48ede6"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1Image
    ''' <summary>
    ''' Each method declared here maps to a vtable slot in declaration order, after IUnknown's
    ''' three, so GetFactory lands on slot 3. Reordering or inserting a member would call a
    ''' different native function. PreserveSig hands back the HRESULT as the Integer result instead
    ''' of raising an exception, so callers must test it themselves: a negative value means failure.
    ''' </summary>
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
End Interface

<ComImport(), Guid("a2296057-ea42-4099-983b-539fb6505426"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1Bitmap
    ''' <summary>
    ''' GetFactory is again the first slot, so both interfaces start from the same resource base.
    ''' Use the factory written to the ByRef argument only when the returned HRESULT is not
    ''' negative.
    ''' </summary>
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
    ''' <summary>
    ''' GetSize, GetPixelSize and GetPixelFormat only hold their places. GetDpi stays at slot 7
    ''' (three IUnknown slots, GetFactory, then these three) only while all three remain.
    ''' </summary>
    <PreserveSig()> Sub GetSize()
    <PreserveSig()> Sub GetPixelSize()
    <PreserveSig()> Sub GetPixelFormat()
    ''' <summary>
    ''' GetDpi returns no status and writes both values through the ByRef Singles.
    ''' </summary>
    <PreserveSig()> Sub GetDpi(ByRef dpiX As Single, ByRef dpiY As Single)
    ''' <summary>
    ''' The three copy methods close this vtable. ID2D1Bitmap1 relies on exactly these eight
    ''' members, GetFactory through CopyFromMemory, as its S00 to S07.
    ''' </summary>
    <PreserveSig()> Function CopyFromBitmap() As Integer
    <PreserveSig()> Function CopyFromRenderTarget() As Integer
    <PreserveSig()> Function CopyFromMemory() As Integer
End Interface

<ComImport(), Guid("a898a84c-3873-4588-b08b-ebbf978df041"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1Bitmap1
    ' The eight slots of ID2D1Bitmap come first.
    <PreserveSig()> Sub S00() : <PreserveSig()> Sub S01() : <PreserveSig()> Sub S02() : <PreserveSig()> Sub S03()
    ''' <summary>
    ''' S00 to S07 fill slots 3 to 10, which puts GetColorContext at slot 11. The placeholders carry
    ''' none of the native parameters.
    ''' </summary>
    <PreserveSig()> Sub S04() : <PreserveSig()> Sub S05() : <PreserveSig()> Sub S06() : <PreserveSig()> Sub S07()
    <PreserveSig()> Sub GetColorContext()
    ''' <summary>
    ''' GetOptions returns the flag value itself, not an HRESULT, which is why its return type is
    ''' the enum. For example, a bitmap made with TARGET Or CANNOT_DRAW reports 3.
    ''' </summary>
    <PreserveSig()> Function GetOptions() As D2D1_BITMAP_OPTIONS
    <PreserveSig()> Function GetSurface() As Integer
    <PreserveSig()> Function Map() As Integer
    <PreserveSig()> Function Unmap() As Integer
End Interface

<ComImport(), Guid("2cd906a7-12e2-11dc-9fed-001143a055f9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1GradientStopCollection
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
    ''' <summary>
    ''' The count comes back directly as a UInt32 with no status code. Reading the stops themselves
    ''' needs GetGradientStops, which is only a placeholder here.
    ''' </summary>
    <PreserveSig()> Function GetGradientStopCount() As UInt32
    <PreserveSig()> Sub GetGradientStops()
    ''' <summary>
    ''' Gamma and extend mode are returned as enum values directly, so neither call can report
    ''' failure.
    ''' </summary>
    <PreserveSig()> Function GetColorInterpolationGamma() As D2D1_GAMMA
    <PreserveSig()> Function GetExtendMode() As D2D1_EXTEND_MODE
End Interface

<ComImport(), Guid("2cd9069d-12e2-11dc-9fed-001143a055f9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1StrokeStyle
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
    ''' <summary>
    ''' Every getter in this interface returns its value directly. The values correspond to the
    ''' fields of D2D1_STROKE_STYLE_PROPERTIES.
    ''' </summary>
    <PreserveSig()> Function GetStartCap() As D2D1_CAP_STYLE
    <PreserveSig()> Function GetEndCap() As D2D1_CAP_STYLE
    <PreserveSig()> Function GetDashCap() As D2D1_CAP_STYLE
    <PreserveSig()> Function GetMiterLimit() As Single
    <PreserveSig()> Function GetLineJoin() As D2D1_LINE_JOIN
    <PreserveSig()> Function GetDashOffset() As Single
    <PreserveSig()> Function GetDashStyle() As D2D1_DASH_STYLE
    <PreserveSig()> Function GetDashesCount() As UInt32
    <PreserveSig()> Sub GetDashes()
End Interface

<ComImport(), Guid("2cd906a2-12e2-11dc-9fed-001143a055f9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID2D1RectangleGeometry
    <PreserveSig()> Function GetFactory(ByRef factory As ID2D1Factory1) As Integer
    ''' <summary>
    ''' The world transform is passed as a raw pointer, so a caller can pass IntPtr.Zero instead of
    ''' building a matrix. The bounds are written into the ByRef rectangle and the HRESULT tells
    ''' whether they are valid.
    ''' </summary>
    <PreserveSig()> Function GetBounds(ByVal worldTransform As IntPtr, ByRef bounds As D2D1_RECT_F) As Integer
    ''' <summary>
    ''' The twelve geometry operations from GetWidenedBounds to Widen only reserve their slots.
    ''' </summary>
    <PreserveSig()> Function GetWidenedBounds() As Integer
    <PreserveSig()> Function StrokeContainsPoint() As Integer
    <PreserveSig()> Function FillContainsPoint() As Integer
    <PreserveSig()> Function CompareWithGeometry() As Integer
    <PreserveSig()> Function Simplify() As Integer
    <PreserveSig()> Function Tessellate() As Integer
    <PreserveSig()> Function CombineWithGeometry() As Integer
    <PreserveSig()> Function Outline() As Integer
    <PreserveSig()> Function ComputeArea() As Integer
    <PreserveSig()> Function ComputeLength() As Integer
    <PreserveSig()> Function ComputePointAtLength() As Integer
    <PreserveSig()> Function Widen() As Integer
    ''' <summary>
    ''' GetRect sits at slot 17 (three IUnknown slots, GetFactory, then thirteen geometry methods).
    ''' It returns the rectangle through its ByRef argument and gives no HRESULT, which is why it is
    ''' a Sub.
    ''' </summary>
    <PreserveSig()> Sub GetRect(ByRef rect As D2D1_RECT_F)
End Interface

<ComImport(), Guid("54ec77fa-1377-44e6-8c32-88fd5f44c84c"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDXGIDevice
    ''' <summary>
    ''' SetPrivateData through GetParent are the four slots of the DXGI object base. That puts
    ''' GetAdapter at slot 7 and the thread-priority pair at slots 10 and 11.
    ''' </summary>
    <PreserveSig()> Function SetPrivateData() As Integer
    <PreserveSig()> Function SetPrivateDataInterface() As Integer
    <PreserveSig()> Function GetPrivateData() As Integer
    <PreserveSig()> Function GetParent() As Integer
    <PreserveSig()> Function GetAdapter() As Integer
    <PreserveSig()> Function CreateSurface() As Integer
    <PreserveSig()> Function QueryResourceResidency() As Integer
    ''' <summary>
    ''' The priority goes in by value and comes back ByRef; both calls return an HRESULT to check.
    ''' </summary>
    <PreserveSig()> Function SetGPUThreadPriority(ByVal priority As Integer) As Integer
    <PreserveSig()> Function GetGPUThreadPriority(ByRef priority As Integer) As Integer
End Interface

<ComImport(), Guid("8339FDE3-106F-47ab-8373-1C6295EB10B3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteInlineObject
    <PreserveSig()> Function Draw() As Integer
    <PreserveSig()> Function GetMetrics() As Integer
    ''' <summary>
    ''' GetOverhangMetrics is the only method here with real parameters; it fills the same structure
    ''' that the text layout's GetOverhangMetrics does.
    ''' </summary>
    <PreserveSig()> Function GetOverhangMetrics(ByRef overhangs As DWRITE_OVERHANG_METRICS) As Integer
    <PreserveSig()> Function GetBreakConditions() As Integer
End Interface

''' <summary>
''' Implemented by DWriteTextRendererBase; IDWriteTextLayout.Draw calls back into it.
''' </summary>
<ComImport(), Guid("ef8a8135-5cc6-45fe-8825-c5a0724eb819"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteTextRenderer
    ''' <summary>
    ''' The three queries before DrawGlyphRun must stay first in this order. A managed implementer
    ''' answers through the ByRef arguments and, because of PreserveSig, returns the HRESULT itself
    ''' instead of throwing.
    ''' </summary>
    <PreserveSig()> Function IsPixelSnappingDisabled(ByVal clientDrawingContext As IntPtr, ByRef isDisabled As Boolean) As Integer
    <PreserveSig()> Function GetCurrentTransform(ByVal clientDrawingContext As IntPtr, ByRef transform As D2D1_MATRIX_3X2_F) As Integer
    <PreserveSig()> Function GetPixelsPerDip(ByVal clientDrawingContext As IntPtr, ByRef pixelsPerDip As Single) As Integer
    ''' <summary>
    ''' clientDrawingContext is the pointer the caller gave to IDWriteTextLayout.Draw, passed along
    ''' unchanged, so a renderer can use it to reach its own drawing state. clientDrawingEffect is
    ''' likewise opaque and is never dereferenced by this declaration.
    ''' </summary>
    <PreserveSig()> Function DrawGlyphRun(ByVal clientDrawingContext As IntPtr, ByVal baselineOriginX As Single, ByVal baselineOriginY As Single, ByVal measuringMode As DWRITE_MEASURING_MODE, ByRef glyphRun As DWRITE_GLYPH_RUN, ByRef glyphRunDescription As DWRITE_GLYPH_RUN_DESCRIPTION, ByVal clientDrawingEffect As IntPtr) As Integer
    <PreserveSig()> Function DrawUnderline(ByVal clientDrawingContext As IntPtr, ByVal baselineOriginX As Single, ByVal baselineOriginY As Single, ByRef underline As DWRITE_UNDERLINE, ByVal clientDrawingEffect As IntPtr) As Integer
    <PreserveSig()> Function DrawStrikethrough(ByVal clientDrawingContext As IntPtr, ByVal baselineOriginX As Single, ByVal baselineOriginY As Single, ByRef strikethrough As DWRITE_STRIKETHROUGH, ByVal clientDrawingEffect As IntPtr) As Integer
    ''' <summary>
    ''' The inline object arrives as an interface, so its GetOverhangMetrics can be called from
    ''' inside the callback.
    ''' </summary>
    <PreserveSig()> Function DrawInlineObject(ByVal clientDrawingContext As IntPtr, ByVal originX As Single, ByVal originY As Single, ByVal inlineObject As IDWriteInlineObject, ByVal isSideways As Boolean, ByVal isRightToLeft As Boolean, ByVal clientDrawingEffect As IntPtr) As Integer
End Interface

''' <summary>
''' The first 25 slots are those of IDWriteTextFormat.
''' </summary>
<ComImport(), Guid("53737037-6d14-410b-9bfe-0b182bb70961"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteTextLayout
    ''' <summary>
    ''' SetTextAlignment is slot 3, directly after IUnknown, because the text-format methods open
    ''' the layout's vtable.
    ''' </summary>
    <PreserveSig()> Function SetTextAlignment(ByVal textAlignment As DWRITE_TEXT_ALIGNMENT) As Integer
    <PreserveSig()> Function SetParagraphAlignment(ByVal paragraphAlignment As DWRITE_PARAGRAPH_ALIGNMENT) As Integer
    <PreserveSig()> Function SetWordWrapping(ByVal wordWrapping As DWRITE_WORD_WRAPPING) As Integer
    <PreserveSig()> Function SetReadingDirection(ByVal direction As DWRITE_READING_DIRECTION) As Integer
    <PreserveSig()> Function SetFlowDirection() As Integer
    <PreserveSig()> Function SetIncrementalTabStop() As Integer
    <PreserveSig()> Function SetTrimming() As Integer
    ''' <summary>
    ''' The method, the spacing and the baseline distance are set together in one call.
    ''' </summary>
    <PreserveSig()> Function SetLineSpacing(ByVal lineSpacingMethod As DWRITE_LINE_SPACING_METHOD, ByVal lineSpacing As Single, ByVal baseline As Single) As Integer
    <PreserveSig()> Function GetTextAlignment() As Integer
    <PreserveSig()> Function GetParagraphAlignment() As Integer
    <PreserveSig()> Function GetWordWrapping() As Integer
    <PreserveSig()> Function GetReadingDirection() As Integer
    <PreserveSig()> Function GetFlowDirection() As Integer
    ''' <summary>
    ''' GetIncrementalTabStop and GetFontSize return Singles directly; the other getters in this
    ''' block are placeholders.
    ''' </summary>
    <PreserveSig()> Function GetIncrementalTabStop() As Single
    <PreserveSig()> Function GetTrimming() As Integer
    <PreserveSig()> Function GetLineSpacing() As Integer
    <PreserveSig()> Function GetFontCollection() As Integer
    <PreserveSig()> Function GetFontFamilyNameLength() As UInt32
    <PreserveSig()> Function GetFontFamilyName() As Integer
    <PreserveSig()> Function GetFontWeight() As Integer
    <PreserveSig()> Function GetFontStyle() As Integer
    <PreserveSig()> Function GetFontStretch() As Integer
    <PreserveSig()> Function GetFontSize() As Single
    <PreserveSig()> Function GetLocaleNameLength() As UInt32
    <PreserveSig()> Function GetLocaleName() As Integer
    ''' <summary>
    ''' SetMaxWidth is slot 28, the first method the layout adds beyond the text format.
    ''' </summary>
    <PreserveSig()> Function SetMaxWidth(ByVal maxWidth As Single) As Integer
    <PreserveSig()> Function SetMaxHeight(ByVal maxHeight As Single) As Integer
    <PreserveSig()> Function SetFontCollection() As Integer
    <PreserveSig()> Function SetFontFamilyName() As Integer
    <PreserveSig()> Function SetFontWeight() As Integer
    <PreserveSig()> Function SetFontStyle() As Integer
    <PreserveSig()> Function SetFontStretch() As Integer
    ''' <summary>
    ''' These range setters take DWRITE_TEXT_RANGE by value as a start position and a length. For
    ''' example, start 0 and length 5 apply the size, underline or strikethrough to the first five
    ''' characters only.
    ''' </summary>
    <PreserveSig()> Function SetFontSize(ByVal fontSize As Single, ByVal textRange As DWRITE_TEXT_RANGE) As Integer
    <PreserveSig()> Function SetUnderline(ByVal hasUnderline As Boolean, ByVal textRange As DWRITE_TEXT_RANGE) As Integer
    <PreserveSig()> Function SetStrikethrough(ByVal hasStrikethrough As Boolean, ByVal textRange As DWRITE_TEXT_RANGE) As Integer
    <PreserveSig()> Function SetDrawingEffect() As Integer
    <PreserveSig()> Function SetInlineObject() As Integer
    <PreserveSig()> Function SetTypography() As Integer
    <PreserveSig()> Function SetLocaleName() As Integer
    <PreserveSig()> Function GetMaxWidth() As Single
    <PreserveSig()> Function GetMaxHeight() As Single
    ''' <summary>
    ''' The getters with the suffix 2 repeat names already used by the text-format slots above. A
    ''' slot is fixed by position, not by name, so the suffix only avoids a duplicate member and
    ''' changes nothing on the native side.
    ''' </summary>
    <PreserveSig()> Function GetFontCollection2() As Integer
    <PreserveSig()> Function GetFontFamilyNameLength2() As Integer
    <PreserveSig()> Function GetFontFamilyName2() As Integer
    <PreserveSig()> Function GetFontWeight2() As Integer
    <PreserveSig()> Function GetFontStyle2() As Integer
    <PreserveSig()> Function GetFontStretch2() As Integer
    <PreserveSig()> Function GetFontSize2() As Integer
    <PreserveSig()> Function GetUnderline() As Integer
    <PreserveSig()> Function GetStrikethrough() As Integer
    <PreserveSig()> Function GetDrawingEffect() As Integer
    <PreserveSig()> Function GetInlineObject() As Integer
    <PreserveSig()> Function GetTypography() As Integer
    <PreserveSig()> Function GetLocaleNameLength2() As Integer
    <PreserveSig()> Function GetLocaleName2() As Integer
    ''' <summary>
    ''' Draw is slot 58. It calls back into the renderer for each glyph run, underline,
    ''' strikethrough and inline object, passing clientDrawingContext along to each callback.
    ''' originX and originY place the layout box.
    ''' </summary>
    <PreserveSig()> Function Draw(ByVal clientDrawingContext As IntPtr, ByVal renderer As IDWriteTextRenderer, ByVal originX As Single, ByVal originY As Single) As Integer
    <PreserveSig()> Function GetLineMetrics() As Integer
    ''' <summary>
    ''' Both metrics calls fill structures the caller supplies ByRef and return an HRESULT.
    ''' </summary>
    <PreserveSig()> Function GetMetrics(ByRef textMetrics As DWRITE_TEXT_METRICS) As Integer
    <PreserveSig()> Function GetOverhangMetrics(ByRef overhangs As DWRITE_OVERHANG_METRICS) As Integer
    <PreserveSig()> Function GetClusterMetrics() As Integer
    ''' <summary>
    ''' The minimum width is written into the ByRef Single; the HRESULT reports whether it was
    ''' computed.
    ''' </summary>
    <PreserveSig()> Function DetermineMinWidth(ByRef minWidth As Single) As Integer
    ''' <summary>
    ''' The point is taken relative to the layout origin. isInside says whether it fell on text at
    ''' all, and isTrailingHit says which side of the cluster was hit.
    ''' </summary>
    <PreserveSig()> Function HitTestPoint(ByVal pointX As Single, ByVal pointY As Single, ByRef isTrailingHit As Boolean, ByRef isInside As Boolean, ByRef hitTestMetrics As DWRITE_HIT_TEST_METRICS) As Integer
    <PreserveSig()> Function HitTestTextPosition(ByVal textPosition As UInt32, ByVal isTrailingHit As Boolean, ByRef pointX As Single, ByRef pointY As Single, ByRef hitTestMetrics As DWRITE_HIT_TEST_METRICS) As Integer
    ''' <summary>
    ''' hitTestMetrics is a raw pointer to a buffer the caller owns, which must hold
    ''' maxHitTestMetricsCount DWRITE_HIT_TEST_METRICS entries. actualHitTestMetricsCount reports
    ''' how many entries the range produced.
    ''' </summary>
    <PreserveSig()> Function HitTestTextRange(ByVal textPosition As UInt32, ByVal textLength As UInt32, ByVal originX As Single, ByVal originY As Single, ByVal hitTestMetrics As IntPtr, ByVal maxHitTestMetricsCount As UInt32, ByRef actualHitTestMetricsCount As UInt32) As Integer
End Interface

''' <summary>
''' IDWriteTextLayout's 64 slots come first, as placeholders here, then the four of this version.
''' </summary>
<ComImport(), Guid("9064d822-80a7-465c-a986-df65f78b8feb"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteTextLayout1
    ''' <summary>
    ''' The 64 placeholders cover slots 3 to 66, which puts SetPairKerning at slot 67. Adding or
    ''' removing a member of IDWriteTextLayout means changing this count to match.
    ''' </summary>
    <PreserveSig()> Sub S00() : <PreserveSig()> Sub S01() : <PreserveSig()> Sub S02() : <PreserveSig()> Sub S03() : <PreserveSig()> Sub S04()
    <PreserveSig()> Sub S05() : <PreserveSig()> Sub S06() : <PreserveSig()> Sub S07() : <PreserveSig()> Sub S08() : <PreserveSig()> Sub S09()
    <PreserveSig()> Sub S10() : <PreserveSig()> Sub S11() : <PreserveSig()> Sub S12() : <PreserveSig()> Sub S13() : <PreserveSig()> Sub S14()
    <PreserveSig()> Sub S15() : <PreserveSig()> Sub S16() : <PreserveSig()> Sub S17() : <PreserveSig()> Sub S18() : <PreserveSig()> Sub S19()
    <PreserveSig()> Sub S20() : <PreserveSig()> Sub S21() : <PreserveSig()> Sub S22() : <PreserveSig()> Sub S23() : <PreserveSig()> Sub S24()
    <PreserveSig()> Sub S25() : <PreserveSig()> Sub S26() : <PreserveSig()> Sub S27() : <PreserveSig()> Sub S28() : <PreserveSig()> Sub S29()
    <PreserveSig()> Sub S30() : <PreserveSig()> Sub S31() : <PreserveSig()> Sub S32() : <PreserveSig()> Sub S33() : <PreserveSig()> Sub S34()
    <PreserveSig()> Sub S35() : <PreserveSig()> Sub S36() : <PreserveSig()> Sub S37() : <PreserveSig()> Sub S38() : <PreserveSig()> Sub S39()
    <PreserveSig()> Sub S40() : <PreserveSig()> Sub S41() : <PreserveSig()> Sub S42() : <PreserveSig()> Sub S43() : <PreserveSig()> Sub S44()
    <PreserveSig()> Sub S45() : <PreserveSig()> Sub S46() : <PreserveSig()> Sub S47() : <PreserveSig()> Sub S48() : <PreserveSig()> Sub S49()
    <PreserveSig()> Sub S50() : <PreserveSig()> Sub S51() : <PreserveSig()> Sub S52() : <PreserveSig()> Sub S53() : <PreserveSig()> Sub S54()
    <PreserveSig()> Sub S55() : <PreserveSig()> Sub S56() : <PreserveSig()> Sub S57() : <PreserveSig()> Sub S58() : <PreserveSig()> Sub S59()
    <PreserveSig()> Sub S60() : <PreserveSig()> Sub S61() : <PreserveSig()> Sub S62() : <PreserveSig()> Sub S63()
    <PreserveSig()> Function SetPairKerning(ByVal isPairKerningEnabled As Boolean, ByVal textRange As DWRITE_TEXT_RANGE) As Integer
    ''' <summary>
    ''' Each getter reports the setting at currentPosition and returns in textRange the span over
    ''' which that setting holds.
    ''' </summary>
    <PreserveSig()> Function GetPairKerning(ByVal currentPosition As UInt32, ByRef isPairKerningEnabled As Boolean, ByRef textRange As DWRITE_TEXT_RANGE) As Integer
    ''' <summary>
    ''' Leading and trailing space is added around each character in the range, and
    ''' minimumAdvanceWidth sets the lower bound of each advance. For example, leading 0, trailing 2
    ''' and minimum 0 widen each character's advance by 2.
    ''' </summary>
    <PreserveSig()> Function SetCharacterSpacing(ByVal leadingSpacing As Single, ByVal trailingSpacing As Single, ByVal minimumAdvanceWidth As Single, ByVal textRange As DWRITE_TEXT_RANGE) As Integer
    <PreserveSig()> Function GetCharacterSpacing(ByVal currentPosition As UInt32, ByRef leadingSpacing As Single, ByRef trailingSpacing As Single, ByRef minimumAdvanceWidth As Single, ByRef textRange As DWRITE_TEXT_RANGE) As Integer
End Interface
