' Enumerates the system's DirectWrite fonts into GraphicsFont records and supplies
' IDWriteTextRenderer implementations that turn laid-out text into Direct2D geometry.
' DWriteTextRendererBase receives DirectWrite's COM callbacks through private Implements methods
' and forwards them to protected overridable ones. Subclasses override only the glyph-run and
' decoration hooks. DWriteTextRenderer fills and strokes each glyph run on a device context, or
' only collects bounds between BeginTest and EndTest. DWriteTextRenderer3D extrudes the same
' geometry into vertices. Both use DWriteHelper to outline glyphs, and DirectWrite reports
' decorations only after SetLayout has enabled them on the layout.
Imports GraphicsEngine
Imports System.Runtime.InteropServices

Public Class DWriteFontHelper
	''' <summary>
	''' Returns each string whose length and text both read with a zero HRESULT, in collection
	''' order. Indices that fail are skipped, so the array can be empty.
	''' </summary>
	Public Shared Function GetNames(names As IDWriteLocalizedStrings) As String()
		Dim sName As New List(Of String)
		For i As Integer = 0 To names.GetCount() - 1
			Dim nLength As UInteger = 0
			If names.GetStringLength(i, nLength) = 0 Then
				Dim desc As New System.Text.StringBuilder(1024)
				' Passes the length plus one so the buffer has room for the terminating null that
				' GetString writes.
				If names.GetString(i, desc, nLength + 1) = 0 Then
					sName.Add(desc.ToString)
				End If
			End If
		Next
		Return sName.ToArray
	End Function

	Public Shared Function GetFonts() As GraphicsEngine.GraphicsFont()
		Dim dw As IDWriteFactory = Nothing
		' A failing HRESULT throws before the Try, so the Finally only releases a factory that was
		' actually created.
		Marshal.ThrowExceptionForHR(DWriteUnmanaged.DWriteCreateFactory(DWRITE_FACTORY_TYPE.DWRITE_FACTORY_TYPE_SHARED, GetType(IDWriteFactory).GUID, dw))
		Try
			' The factory is released after enumeration, even if the overload throws.
			Return DWriteFontHelper.GetFonts(dw)
		Finally
			Marshal.ReleaseComObject(dw)
		End Try
	End Function

	''' <summary>
	''' Walks every family in the system collection and every font in each family. A font becomes
	''' one GraphicsFont only if it has at least one face name. Any call that returns a nonzero
	''' HRESULT skips that family or font without raising an error. Each COM object is released in
	''' the Finally at its own nesting level.
	''' </summary>
	Public Shared Function GetFonts(dw As IDWriteFactory) As GraphicsEngine.GraphicsFont()
		Dim fonts As New List(Of GraphicsEngine.GraphicsFont)
		Dim pCollection As IDWriteFontCollection = Nothing
		' Passing True asks DirectWrite to check for newly installed fonts before returning the
		' collection.
		Marshal.ThrowExceptionForHR(dw.GetSystemFontCollection(pCollection, True))
		Try
			For i As Integer = 0 To pCollection.GetFontFamilyCount - 1
				Dim pFamily As IDWriteFontFamily = Nothing
				If pCollection.GetFontFamily(i, pFamily) = 0 Then
					Try
						Dim pNames As IDWriteLocalizedStrings = Nothing
						If pFamily.GetFamilyNames(pNames) = 0 Then
							Try
								Dim names() As String = GetNames(pNames)
								' A family with no readable name is skipped with all its fonts.
								If names.Length > 0 Then
									For nFont As Integer = 0 To pFamily.GetFontCount - 1
										Dim pFont As IDWriteFont = Nothing
										If pFamily.GetFont(nFont, pFont) = 0 Then
											Try
												Dim pFaceNames As IDWriteLocalizedStrings = Nothing
												If pFont.GetFaceNames(pFaceNames) = 0 Then
													Try
														Dim faceNames() As String = GetNames(pFaceNames)
														If faceNames.Length > 0 Then
															' Uses the first family name and the first face name
															' in collection order, with no choice of locale.
															Dim f As New GraphicsEngine.GraphicsFont(names(0), faceNames(0), pFont.GetWeight(), pFont.GetStyle(), pFont.GetStretch())
															fonts.Add(f)
														End If
													Finally
														Marshal.ReleaseComObject(pFaceNames)
													End Try
												End If
											Finally
												Marshal.ReleaseComObject(pFont)
											End Try
										End If
									Next
								End If
							Finally
								Marshal.ReleaseComObject(pNames)
							End Try
						End If
					Finally
						Marshal.ReleaseComObject(pFamily)
					End Try
				End If
			Next
		Finally
			Marshal.ReleaseComObject(pCollection)
		End Try
		Return fonts.ToArray
	End Function
End Class

Public Class DWriteHelper
	''' <summary>
	''' Builds an identity matrix plus a translation, so originX 10 and originY 20 map a point (x,
	''' y) to (x + 10, y + 20).
	''' </summary>
	Public Shared Function CreateMatrix(originX As Single, originY As Single) As D2D1_MATRIX_3X2_F
		Return New D2D1_MATRIX_3X2_F With {._11 = 1, ._12 = 0, ._21 = 0, ._22 = 1, ._31 = originX, ._32 = originY}
	End Function

	''' <summary>
	''' Writes the glyph outlines into a new path geometry through its sink, then wraps that
	''' geometry in a translation to the baseline origin. Returns Nothing if any step fails, and the
	''' caller must release the geometry it gets back.
	''' </summary>
	Public Shared Function CreateGeometryFromGlyp(f As ID2D1Factory1, glyphRun As DWRITE_GLYPH_RUN, originX As Single, originY As Single) As ID2D1TransformedGeometry
		Dim pPathGeometry As ID2D1PathGeometry = Nothing
		If f.CreatePathGeometry(pPathGeometry) = 0 Then
			Try
				Dim pSink As ID2D1GeometrySink = Nothing
				If pPathGeometry.Open(pSink) = 0 Then
					Try
						' bidiLevel Mod 2 gives the right-to-left flag: odd levels are
						' right-to-left, so level 1 yields 1 and level 2 yields 0.
						Dim nHR As Integer = glyphRun.fontFace.GetGlyphRunOutline(glyphRun.fontEmSize, glyphRun.glyphIndices, glyphRun.glyphAdvances, glyphRun.glyphOffsets, glyphRun.glyphCount, glyphRun.isSideways, glyphRun.bidiLevel Mod 2, pSink)
						If nHR = 0 Then
							Dim matrix As D2D1_MATRIX_3X2_F = DWriteHelper.CreateMatrix(originX, originY)
							Dim transformedGeometry As ID2D1TransformedGeometry = Nothing
							nHR = f.CreateTransformedGeometry(pPathGeometry, matrix, transformedGeometry)
							If nHR = 0 Then
								' Returning here still runs both Finally blocks, so the sink is
								' closed and released and the path geometry reference is dropped.
								Return transformedGeometry
							End If
						End If
					Finally
						' The sink is closed on every path out of the block, whether or not the
						' outline succeeded.
						pSink.Close()
						Marshal.ReleaseComObject(pSink)
					End Try
				End If
			Finally
				Marshal.ReleaseComObject(pPathGeometry)
			End Try
		End If
		Return Nothing
	End Function
End Class
''' <summary>
''' Draws text layouts by filling and outlining glyph geometry with the supplied brushes. Between
''' BeginTest and EndTest it measures the text instead of drawing it.
''' </summary>
Public Class DWriteTextRenderer
	Inherits DWriteTextRendererBase

	''' <summary>
	''' Switches to measuring mode. left and top start at NO_VALUE so the first smaller bound
	''' replaces them, while right and bottom start at 0 so only positive extents grow them.
	''' </summary>
	Public Sub BeginTest()
		m_TestOnly = True
		m_TestDimensions = New D2D1_RECT_F
		m_TestDimensions.left = NO_VALUE
		m_TestDimensions.top = NO_VALUE
	End Sub

	''' <summary>
	''' Leaves measuring mode. With textAreaOnly the size is that of the union of bounds; otherwise
	''' it runs from (0,0) to the right and bottom edges. Example with textAreaOnly: left 2, right
	''' 50.4, stroke 2 gives 48.4 + 2 = 50.4, truncated to 50, then 51.
	''' </summary>
	Public Function EndTest(textAreaOnly As Boolean) As GraphicsEngine.GraphicsVector2
		m_TestOnly = False
		Dim msr As New GraphicsEngine.GraphicsVector2
		If textAreaOnly Then
			msr.X = m_TestDimensions.right - m_TestDimensions.left
			msr.Y = m_TestDimensions.bottom - m_TestDimensions.top
		Else
			msr.X = m_TestDimensions.right
			msr.Y = m_TestDimensions.bottom
		End If
		' If nothing was measured, left is still NO_VALUE while right is 0, so a textAreaOnly
		' width is negative; it is clamped to 0 here and becomes 1 below.
		If msr.X < 0.0F Then msr.X = 0
		If msr.Y < 0.0F Then msr.Y = 0
		' Adds the whole stroke width once, because DrawGlyphRun shifts every run by half of it.
		If m_StrokeWidth > 0.0F Then
			msr.X += m_StrokeWidth
			msr.Y += m_StrokeWidth
		End If
		' Need to make sure we return a large enough measure.
		msr.X = System.Math.Truncate(msr.X)
		msr.Y = System.Math.Truncate(msr.Y)
		msr.X += 1
		msr.Y += 1
		Return msr
	End Function

	''' <summary>
	''' Grows the running rectangle to include this geometry's bounds. Direct2D reports empty
	''' geometry with left greater than right, and such bounds are ignored.
	''' </summary>
	Private Sub UpdateDimensions(t As ID2D1TransformedGeometry)
		Dim bounds As D2D1_RECT_F
		If t.GetBounds(IntPtr.Zero, bounds) = 0 Then
			If bounds.left <= bounds.right Then
				If bounds.left < m_TestDimensions.left Then
					m_TestDimensions.left = bounds.left
				End If
				If bounds.right > m_TestDimensions.right Then
					m_TestDimensions.right = bounds.right
				End If
				If bounds.top < m_TestDimensions.top Then
					m_TestDimensions.top = bounds.top
				End If
				If bounds.bottom > m_TestDimensions.bottom Then
					m_TestDimensions.bottom = bounds.bottom
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' A strokeWidth of 0 turns off outlines and the origin shift. colorFontSupport makes Draw hand
	''' the whole layout to Direct2D instead of calling back into this renderer.
	''' </summary>
	Public Sub New(factory As ID2D1Factory1,
	 context As ID2D1DeviceContext,
	 drawBrush As D2D1Brush,
	 fillBrush As D2D1Brush,
	 strokeWidth As Single,
	 strokeStyle As D2D1StrokeStyle,
	 underline As DWRITE_TEXT_DECORATION_FORMAT,
	 strikethrough As DWRITE_TEXT_DECORATION_FORMAT,
	 colorFontSupport As Boolean)
		MyBase.New(factory, context, underline, strikethrough)
		m_DrawBrush = drawBrush
		m_FillBrush = fillBrush
		m_StrokeWidth = strokeWidth
		m_StrokeStyle = strokeStyle
		m_ColorFontSupport = colorFontSupport
	End Sub

	''' <summary>
	''' With color font support, the context draws the layout itself with the fill brush, so no
	''' callbacks run. In that case the stroke brush is unused, and measuring mode neither draws nor
	''' records bounds. Otherwise layout.Draw calls back DrawGlyphRun and the decoration methods on
	''' Me.
	''' </summary>
	Public Sub Draw(t As IDWriteTextLayout, x As Single, y As Single)
		If m_ColorFontSupport Then
			If Not m_TestOnly Then
				Dim pt As D2D1_POINT_2F
				pt.x = x
				pt.y = y
				If m_FillBrush IsNot Nothing Then
					m_Context.DrawTextLayout(pt, t, m_FillBrush.Brush, D2D1_DRAW_TEXT_OPTIONS.D2D1_DRAW_TEXT_OPTIONS_ENABLE_COLOR_FONT)
				End If
			End If
		Else
			t.Draw(IntPtr.Zero, Me, x, y)
		End If
	End Sub

	''' <summary>
	''' Fits the brush to the geometry's bounding box through b.Resize, so positioned brushes span
	''' each run. A box with zero or negative width or height leaves the brush unchanged.
	''' </summary>
	Private Sub ConfigureBrush(g As ID2D1TransformedGeometry, b As D2D1Brush)
		Dim bounds As New D2D1_RECT_F
		If g.GetBounds(IntPtr.Zero, bounds) = 0 Then
			Dim width As Single = bounds.right - bounds.left
			Dim height As Single = bounds.bottom - bounds.top
			If (width > 0.0F) And (height > 0) Then
				b.Resize(bounds.left, bounds.top, width, height)
			End If
		End If
	End Sub

	''' <summary>
	''' Shifts the origin by half the stroke width so the outline stays right of and below the
	''' origin; stroke 4 moves it by (2, 2). The fill is drawn before the stroke so the outline lies
	''' on top. Always returns 0, so a run whose geometry fails is skipped silently.
	''' </summary>
	Protected Overloads Overrides Function DrawGlyphRun(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, measuringMode As DWRITE_MEASURING_MODE, ByRef glyphRun As DWRITE_GLYPH_RUN, ByRef glyphRunDescription As DWRITE_GLYPH_RUN_DESCRIPTION, clientDrawingEffect As IntPtr) As Integer
		If m_StrokeWidth > 0.0F Then
			baselineOriginX += m_StrokeWidth / 2
			baselineOriginY += m_StrokeWidth / 2
		End If

		Dim pGeometry As ID2D1TransformedGeometry = DWriteHelper.CreateGeometryFromGlyp(m_Factory, glyphRun, baselineOriginX, baselineOriginY)
		If pGeometry IsNot Nothing Then
			Try
				If m_TestOnly Then
					UpdateDimensions(pGeometry)
				Else
					If m_FillBrush IsNot Nothing Then
						ConfigureBrush(pGeometry, m_FillBrush)
						m_Context.FillGeometry(pGeometry, m_FillBrush.Brush, IntPtr.Zero)
					End If
					If (m_StrokeWidth > 0.0F) AndAlso (m_DrawBrush IsNot Nothing) Then
						ConfigureBrush(pGeometry, m_DrawBrush)
						m_Context.DrawGeometry(pGeometry, m_DrawBrush.Brush, m_StrokeWidth, m_StrokeStyle.StrokeStyle)
					End If
				End If
			Finally
				Marshal.ReleaseComObject(pGeometry)
			End Try
		End If
		Return 0
	End Function

	''' <summary>
	''' The decoration's own fill brush, stroke brush and thickness fall back to the renderer's when
	''' unset. The stroke style falls back together with the stroke brush. Nothing is drawn or
	''' measured unless some fill brush exists.
	''' </summary>
	Protected Overrides Sub DrawDecoration(fmt As DWRITE_TEXT_DECORATION_FORMAT, baselineOriginX As Single, baselineOriginY As Single, offset As Single, width As Single, thickness As Single)
		Dim pFillBrush As D2D1Brush = fmt.fill
		Dim pStrokeBrush As D2D1Brush = fmt.stroke
		Dim pStrokeStyle As D2D1StrokeStyle = fmt.style
		Dim pThickness As Single = fmt.thickness
		If pStrokeBrush Is Nothing Then
			pStrokeBrush = m_DrawBrush
			pStrokeStyle = m_StrokeStyle
		End If
		If pFillBrush Is Nothing Then
			pFillBrush = m_FillBrush
		End If
		If pThickness = 0.0F Then
			pThickness = m_StrokeWidth
		End If
		If pFillBrush IsNot Nothing Then

			' The rectangle uses DirectWrite's offset, width and thickness; pThickness only sets
			' the outline pen width.
			Dim g As ID2D1TransformedGeometry = CreateDecorationGeometry(baselineOriginX, baselineOriginY, offset, width, thickness)
			Try
				If m_TestOnly Then
					UpdateDimensions(g)
				Else
					If pFillBrush IsNot Nothing Then
						ConfigureBrush(g, pFillBrush)
						m_Context.FillGeometry(g, pFillBrush.Brush, IntPtr.Zero)
					End If
					If (pThickness > 0.0F) AndAlso (pStrokeBrush IsNot Nothing) Then
						ConfigureBrush(g, pStrokeBrush)
						m_Context.DrawGeometry(g, pStrokeBrush.Brush, pThickness, pStrokeStyle.StrokeStyle)
					End If
				End If
			Finally
				Marshal.ReleaseComObject(g)
			End Try
		End If
	End Sub

	''' <summary>
	''' Starting value for the minimum left and top edges during measuring.
	''' </summary>
	Private Const NO_VALUE As Single = 65536.0F
	Private m_DrawBrush As D2D1Brush
	Private m_FillBrush As D2D1Brush
	''' <summary>
	''' Outline width; 0 turns off stroking, the origin shift in DrawGlyphRun, and the padding added
	''' in EndTest.
	''' </summary>
	Private m_StrokeWidth As Single = 0
	Private m_StrokeStyle As D2D1StrokeStyle
	Private m_TestOnly As Boolean
	Private m_TestDimensions As D2D1_RECT_F
	Private m_ColorFontSupport As Boolean = False
End Class

''' <summary>
''' Collects vertices by passing each glyph run and decoration to D2DExtruder.ExtrudeGeometry
''' instead of drawing them. The list is never cleared, so vertices from every layout drawn with one
''' instance accumulate.
''' </summary>
Public Class DWriteTextRenderer3D
	Inherits DWriteTextRendererBase

	Public Sub New(f As ID2D1Factory1, ctx As ID2D1DeviceContext, underline As DWRITE_TEXT_DECORATION_FORMAT, strikethrough As DWRITE_TEXT_DECORATION_FORMAT)
		MyBase.New(f, ctx, underline, strikethrough)
	End Sub

	''' <summary>
	''' Handles both underline and strikethrough, and ignores the brushes and thickness held in fmt.
	''' </summary>
	Protected Overloads Overrides Sub DrawDecoration(fmt As DWRITE_TEXT_DECORATION_FORMAT, baselineOriginX As Single, baselineOriginY As Single, offset As Single, width As Single, thickness As Single)
		Dim pGeometry As ID2D1TransformedGeometry = CreateDecorationGeometry(baselineOriginX, baselineOriginY, offset, width, thickness)
		If pGeometry IsNot Nothing Then
			Try
				m_VertexList.AddRange(D2DExtruder.ExtrudeGeometry(m_Factory, pGeometry, 1))
			Finally
				Marshal.ReleaseComObject(pGeometry)
			End Try
		End If
	End Sub

	Protected Overloads Overrides Function DrawGlyphRun(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, measuringMode As DWRITE_MEASURING_MODE, ByRef glyphRun As DWRITE_GLYPH_RUN, ByRef glyphRunDescription As DWRITE_GLYPH_RUN_DESCRIPTION, clientDrawingEffect As IntPtr) As Integer
		Dim pGeometry As ID2D1TransformedGeometry = DWriteHelper.CreateGeometryFromGlyp(m_Factory, glyphRun, baselineOriginX, baselineOriginY)
		If pGeometry IsNot Nothing Then
			Try
				m_VertexList.AddRange(D2DExtruder.ExtrudeGeometry(m_Factory, pGeometry, 1))
			Finally
				Marshal.ReleaseComObject(pGeometry)
			End Try
		End If
		Return 0
	End Function
	''' <summary>
	''' ToArray gives the caller a new array, so later draws do not change an array already
	''' returned.
	''' </summary>
	Public ReadOnly Property Vertex As GraphicsVertex()
		Get
			Return m_VertexList.ToArray
		End Get
	End Property
	Private m_VertexList As New List(Of GraphicsVertex)
End Class

''' <summary>
''' Each interface method is a private Implements wrapper that calls a Protected Overridable method,
''' so subclasses override only what they need. The defaults report no inline objects and draw
''' nothing.
''' </summary>
Public Class DWriteTextRendererBase
	Implements IDWriteTextRenderer
	Sub New(f As ID2D1Factory1, ctx As ID2D1DeviceContext, underline As DWRITE_TEXT_DECORATION_FORMAT, strikethrough As DWRITE_TEXT_DECORATION_FORMAT)
		m_Factory = f
		m_Context = ctx
		m_Underline = underline
		m_Strikethough = strikethrough
	End Sub

	''' <summary>
	''' Start 0 with length UInt32.MaxValue covers the whole text of any layout. Decorations are
	''' enabled only for formats whose enabled flag is set.
	''' </summary>
	Public Sub SetLayout(l As IDWriteTextLayout)
		Dim range As New DWRITE_TEXT_RANGE
		range.startPosition = &H0
		range.length = UInt32.MaxValue

		If m_Underline.enabled Then
			l.SetUnderline(True, range)
		End If
		If m_Strikethough.enabled Then
			l.SetStrikethrough(True, range)
		End If
	End Sub

	''' <summary>
	''' Reports pixel snapping as enabled.
	''' </summary>
	Protected Overridable Function IsPixelSnappingDisabled(clientDrawingContext As IntPtr, ByRef isDisabled As Boolean) As Integer
		isDisabled = False
		Return 0
	End Function
	Private Function IDWriteTextRenderer_IsPixelSnappingDisabled(clientDrawingContext As IntPtr, ByRef isDisabled As Boolean) As Integer Implements IDWriteTextRenderer.IsPixelSnappingDisabled
		Return Me.IsPixelSnappingDisabled(clientDrawingContext, isDisabled)
	End Function

	''' <summary>
	''' Gives DirectWrite the context's current transform, so glyphs are placed under the same
	''' transform used to draw them.
	''' </summary>
	Protected Overridable Function GetCurrentTransform(clientDrawingContext As IntPtr, ByRef transform As D2D1_MATRIX_3X2_F) As Integer
		m_Context.GetTransform(transform)
		Return 0
	End Function
	Private Function IDWriteTextRenderer_GetCurrentTransform(clientDrawingContext As IntPtr, ByRef transform As D2D1_MATRIX_3X2_F) As Integer Implements IDWriteTextRenderer.GetCurrentTransform
		Return Me.GetCurrentTransform(clientDrawingContext, transform)
	End Function

	''' <summary>
	''' Only the X DPI is used: 144 dpi gives 144 / 96 = 1.5 pixels per DIP.
	''' </summary>
	Protected Overridable Function GetPixelsPerDip(clientDrawingContext As System.IntPtr, ByRef pixelsPerDip As System.Single) As Integer
		Dim dpiX As Single
		Dim dpiY As Single
		m_Context.GetDpi(dpiX, dpiY)
		pixelsPerDip = dpiX / 96
		Return 0
	End Function
	Private Function IDWriteTextRenderer_GetPixelsPerDip(clientDrawingContext As IntPtr, ByRef pixelsPerDip As Single) As Integer Implements IDWriteTextRenderer.GetPixelsPerDip
		Return Me.GetPixelsPerDip(clientDrawingContext, pixelsPerDip)
	End Function


	Protected Overridable Function DrawGlyphRun(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, measuringMode As DWRITE_MEASURING_MODE, ByRef glyphRun As DWRITE_GLYPH_RUN, ByRef glyphRunDescription As DWRITE_GLYPH_RUN_DESCRIPTION, clientDrawingEffect As IntPtr) As Integer
		Return 0
	End Function
	Private Function IDWriteTextRenderer_DrawGlyphRun(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, measuringMode As DWRITE_MEASURING_MODE, ByRef glyphRun As DWRITE_GLYPH_RUN, ByRef glyphRunDescription As DWRITE_GLYPH_RUN_DESCRIPTION, clientDrawingEffect As IntPtr) As Integer Implements IDWriteTextRenderer.DrawGlyphRun
		Return Me.DrawGlyphRun(clientDrawingContext, baselineOriginX, baselineOriginY, measuringMode, glyphRun, glyphRunDescription, clientDrawingEffect)
	End Function

	''' <summary>
	''' Draws only when the underline format's location is Underline, passing through the offset,
	''' width and thickness that DirectWrite measured.
	''' </summary>
	Protected Overridable Function DrawUnderline(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, ByRef underline As DWRITE_UNDERLINE, clientDrawingEffect As System.IntPtr) As Integer
		If m_Underline.location = GraphicsEngine.GraphicsTextDecorationLocation.Underline Then
			DrawDecoration(m_Underline, baselineOriginX, baselineOriginY, underline.offset, underline.width, underline.thickness)
		End If
		Return 0
	End Function
	Private Function IDWriteTextRenderer_DrawUnderline(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, ByRef underline As DWRITE_UNDERLINE, clientDrawingEffect As System.IntPtr) As Integer Implements IDWriteTextRenderer.DrawUnderline
		Return Me.DrawUnderline(clientDrawingContext, baselineOriginX, baselineOriginY, underline, clientDrawingEffect)
	End Function

	''' <summary>
	''' Draws only when the strikethrough format's location is Strikethrough; otherwise the callback
	''' does nothing and still returns 0.
	''' </summary>
	Protected Overridable Function DrawStrikethrough(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, ByRef strikethrough As DWRITE_STRIKETHROUGH, clientDrawingEffect As System.IntPtr) As Integer
		If m_Strikethough.location = GraphicsEngine.GraphicsTextDecorationLocation.Strikethrough Then
			DrawDecoration(m_Strikethough, baselineOriginX, baselineOriginY, strikethrough.offset, strikethrough.width, strikethrough.thickness)
		End If
		Return 0
	End Function
	Private Function IDWriteTextRenderer_DrawStrikethrough(clientDrawingContext As IntPtr, baselineOriginX As Single, baselineOriginY As Single, ByRef strikethrough As DWRITE_STRIKETHROUGH, clientDrawingEffect As System.IntPtr) As Integer Implements IDWriteTextRenderer.DrawStrikethrough
		Return Me.DrawStrikethrough(clientDrawingContext, baselineOriginX, baselineOriginY, strikethrough, clientDrawingEffect)
	End Function

	''' <summary>
	''' Inline objects are accepted and ignored.
	''' </summary>
	Protected Overridable Function DrawInlineObject(clientDrawingContext As IntPtr, originX As Single, originY As Single, inlineObject As IDWriteInlineObject, isSideways As Boolean, isRightToLeft As Boolean, clientDrawingEffect As System.IntPtr) As Integer
		Return 0
	End Function
	Private Function IDWriteTextRenderer_DrawInlineObject(clientDrawingContext As IntPtr, originX As Single, originY As Single, inlineObject As IDWriteInlineObject, isSideways As Boolean, isRightToLeft As Boolean, clientDrawingEffect As IntPtr) As Integer Implements IDWriteTextRenderer.DrawInlineObject
		Return Me.DrawInlineObject(clientDrawingContext, originX, originY, inlineObject, isSideways, isRightToLeft, clientDrawingEffect)
	End Function

	Protected Overridable Sub DrawDecoration(fmt As DWRITE_TEXT_DECORATION_FORMAT, baselineOriginX As Single, baselineOriginY As Single, offset As Single, width As Single, thickness As Single)
	End Sub
	''' <summary>
	''' Builds a rectangle from x 0 to width and from y offset to offset + thickness, relative to
	''' the baseline, then translates it. Origin (10, 50) with offset 2, width 100 and thickness 1
	''' covers x 10 to 110 and y 52 to 53. Returns Nothing on failure, and the caller releases the
	''' result.
	''' </summary>
	Protected Function CreateDecorationGeometry(baselineOriginX As Single, baselineOriginY As Single, offset As Single, width As Single, thickness As Single) As ID2D1TransformedGeometry
		Dim r As New D2D1_RECT_F
		r.left = 0
		r.top = offset
		r.right = width
		r.bottom = offset + thickness

		Dim pRect As ID2D1RectangleGeometry = Nothing
		If m_Factory.CreateRectangleGeometry(r, pRect) = 0 Then
			Try
				Dim matrix As D2D1_MATRIX_3X2_F = DWriteHelper.CreateMatrix(baselineOriginX, baselineOriginY)
				Dim transformedGeometry As ID2D1TransformedGeometry = Nothing
				Dim nHR As Integer = m_Factory.CreateTransformedGeometry(pRect, matrix, transformedGeometry)
				If nHR = 0 Then
					Return transformedGeometry
				End If
			Finally
				Marshal.ReleaseComObject(pRect)
			End Try
		End If
		Return Nothing
	End Function
	Protected m_Factory As ID2D1Factory1
	Protected m_Context As ID2D1DeviceContext
	Protected m_Underline As DWRITE_TEXT_DECORATION_FORMAT
	Protected m_Strikethough As DWRITE_TEXT_DECORATION_FORMAT
End Class
''' <summary>
''' Platform call into Dwrite.dll. The factory comes back through the ByRef argument and the return
''' value is an HRESULT.
''' </summary>
Public Class DWriteUnmanaged
	<System.Runtime.InteropServices.DllImport("Dwrite.dll", EntryPoint:="DWriteCreateFactory")>
	Public Shared Function DWriteCreateFactory(factoryType As DWRITE_FACTORY_TYPE, ByRef iid As System.Guid, ByRef factory As IDWriteFactory) As Integer
	End Function
End Class
