' Wraps DirectWrite text for drawing through a Direct2D device. A text format is built once from
' the properties, and each text change builds a new layout: it shrinks the font for Overflow
' autosize, applies letter spacing, and caches the overhang offset and the measured size. Drawing
' and measuring share one custom renderer; measuring runs it in a test mode and keeps the larger
' of its bounds and the layout metrics. Caret and selection are drawn from hit-test metrics, with
' brushes created on first use. Layout access is guarded by m_SyncRoot, and text-change, hit-test
' and caret-move calls made on an STA thread are re-sent through GraphicsDispatcher.
Imports System.Runtime.InteropServices
Imports GraphicsEngine

Public Class D2D1Text
    Inherits GraphicsText

    Private m_Device As D2D1Device
    Private m_Format As IDWriteTextFormat
    Private m_Layout As IDWriteTextLayout
    Private m_Renderer As DWriteTextRenderer
    ''' <summary>
    ''' Offset added to every draw origin so overhanging glyphs are shifted by their edge metrics;
    ''' recomputed on each text change.
    ''' </summary>
    Private m_Overhang As GraphicsVector2
    ''' <summary>
    ''' Guards m_Layout and the shared renderer. OnTextChanged and Draw reach CalculateDimensions or
    ''' DrawInternal while already holding it, which works because SyncLock is reentrant on the same
    ''' thread.
    ''' </summary>
    Private m_SyncRoot As New Object
    ''' <summary>
    ''' These three are created only by CreateSelectionResources and released in DisposeInternal.
    ''' </summary>
    Private m_BackgroundBrush As D2D1Brush
    Private m_ForegroundBrush As D2D1Brush
    Private m_StrokeStyle As D2D1StrokeStyle
    ''' <summary>
    ''' Set only when the width or height autosizes; otherwise it keeps its default value.
    ''' </summary>
    Private m_Dimensions As GraphicsVector2

    ''' <summary>
    ''' A customSize of 0 means "use props.FontSize". The function also writes back into props:
    ''' autosize modes overwrite VerticalAlign, TextAlign and WordWrapping, so callers see those
    ''' changes.
    ''' </summary>
    Public Shared Function CreateTextFormat(ByVal dev As D2D1Device, ByVal props As GraphicsTextPropertiesBase, Optional ByVal customSize As Single = 0.0F) As IDWriteTextFormat
        If customSize = 0.0F Then customSize = props.FontSize
        Dim f As IDWriteTextFormat = Nothing
        ' Passing IntPtr.Zero selects the system font collection, and the locale is fixed to
        ' en-us. A failing HRESULT throws, so f is never returned unset.
        Marshal.ThrowExceptionForHR(dev.DWFactory.CreateTextFormat(props.FontFamily, IntPtr.Zero, props.FontWeight, props.FontStyle, props.FontStretch, customSize, "en-us", f))

        ' An autosized height becomes Single.MaxValue in OnTextChanged, so centring or
        ' bottom-aligning inside that box would place the text far from the origin; top alignment
        ' keeps it at the origin.
        If props.AutoSize = GraphicsAutoSize.Height Or props.AutoSize = GraphicsAutoSize.Size Then props.VerticalAlign = GraphicsVerticalAlign.Top

        ' The width gets the same treatment: text is pinned to its leading edge, which is the
        ' right edge for RTL and the left edge otherwise.
        If props.AutoSize = GraphicsAutoSize.Width Or props.AutoSize = GraphicsAutoSize.Size Then
            If props.ReadingDirection = GraphicsReadingDirection.RTL Then
                props.TextAlign = GraphicsTextAlign.Right
            Else
                props.TextAlign = GraphicsTextAlign.Left
            End If
        End If

        If props.AutoSize = GraphicsAutoSize.Size Then props.WordWrapping = GraphicsWordWrapping.NoWrap

        ' A value with no matching Case leaves the format's default for that setting.
        Select Case props.VerticalAlign
            Case GraphicsVerticalAlign.Top
                f.SetParagraphAlignment(DWRITE_PARAGRAPH_ALIGNMENT.DWRITE_PARAGRAPH_ALIGNMENT_NEAR)
            Case GraphicsVerticalAlign.Middle
                f.SetParagraphAlignment(DWRITE_PARAGRAPH_ALIGNMENT.DWRITE_PARAGRAPH_ALIGNMENT_CENTER)
            Case GraphicsVerticalAlign.Bottom
                f.SetParagraphAlignment(DWRITE_PARAGRAPH_ALIGNMENT.DWRITE_PARAGRAPH_ALIGNMENT_FAR)
        End Select

        Select Case props.TextAlign
            Case GraphicsTextAlign.Left
                f.SetTextAlignment(DWRITE_TEXT_ALIGNMENT.DWRITE_TEXT_ALIGNMENT_LEADING)
            Case GraphicsTextAlign.Right
                f.SetTextAlignment(DWRITE_TEXT_ALIGNMENT.DWRITE_TEXT_ALIGNMENT_TRAILING)
            Case GraphicsTextAlign.Center
                f.SetTextAlignment(DWRITE_TEXT_ALIGNMENT.DWRITE_TEXT_ALIGNMENT_CENTER)
            Case GraphicsTextAlign.Justified
                f.SetTextAlignment(DWRITE_TEXT_ALIGNMENT.DWRITE_TEXT_ALIGNMENT_JUSTIFIED)
        End Select

        Select Case props.WordWrapping
            Case GraphicsWordWrapping.Wrap
                f.SetWordWrapping(DWRITE_WORD_WRAPPING.DWRITE_WORD_WRAPPING_WRAP)
            Case GraphicsWordWrapping.NoWrap
                f.SetWordWrapping(DWRITE_WORD_WRAPPING.DWRITE_WORD_WRAPPING_NO_WRAP)
        End Select

        Select Case props.ReadingDirection
            Case GraphicsReadingDirection.LTR
                f.SetReadingDirection(DWRITE_READING_DIRECTION.DWRITE_READING_DIRECTION_LEFT_TO_RIGHT)
            Case GraphicsReadingDirection.RTL
                f.SetReadingDirection(DWRITE_READING_DIRECTION.DWRITE_READING_DIRECTION_RIGHT_TO_LEFT)
        End Select

        ' Values up to 2 are treated as a proportional multiplier and larger values as a uniform
        ' distance. For example, 1.5 gives proportional 1.5 and 18 gives uniform 18. The same
        ' number is passed as both the spacing and the baseline, and 0 or less keeps the default
        ' spacing.
        If props.LineSpacing > 0F Then
            Dim lm As DWRITE_LINE_SPACING_METHOD = DWRITE_LINE_SPACING_METHOD.Proportional
            If props.LineSpacing > 2F Then lm = DWRITE_LINE_SPACING_METHOD.Uniform
            f.SetLineSpacing(lm, props.LineSpacing, props.LineSpacing)
        End If
        Return f
    End Function

    ''' <summary>
    ''' m_Layout stays Nothing until OnTextChanged runs, so Draw does nothing before the first text
    ''' change.
    ''' </summary>
    Public Sub New(ByVal props As GraphicsTextProperties, ByVal dev As D2D1Device)
        MyBase.New(props)
        m_Device = dev
        m_Format = CreateTextFormat(dev, props)

        ' StrokeBrush, FillBrush and StrokeStyle are dereferenced, so they must be set. A resource
        ' that resolves to Nothing is passed to the renderer as Nothing.
        Dim stroke As D2D1Brush = CType(m_Properties.StrokeBrush.GetResource(), D2D1Brush)
        Dim fill As D2D1Brush = CType(m_Properties.FillBrush.GetResource(), D2D1Brush)
        Dim style As D2D1StrokeStyle = CType(m_Properties.StrokeStyle.GetResource(), D2D1StrokeStyle)
        Dim fillPtr As D2D1Brush = Nothing
        Dim strokePtr As D2D1Brush = Nothing
        Dim stylePtr As D2D1StrokeStyle = Nothing
        If stroke IsNot Nothing Then strokePtr = stroke
        If fill IsNot Nothing Then fillPtr = fill
        If style IsNot Nothing Then stylePtr = style

        Dim underline As New DWRITE_TEXT_DECORATION_FORMAT
        Dim strikethrough As New DWRITE_TEXT_DECORATION_FORMAT
        ' Filled from m_Properties.Decorations; if there are none, both structures keep their
        ' defaults.
        CreateDecorations(m_Properties, underline, strikethrough)

        Dim isEmoji As Boolean = False
        ' A case-sensitive substring test on the family name; the resulting flag is passed to the
        ' renderer.
        If m_Properties.FontFamily.Contains("Emoji") Then isEmoji = True

        m_Renderer = New DWriteTextRenderer(m_Device.Factory, m_Device.D2Context, strokePtr, fillPtr, m_Properties.StrokeThickness, stylePtr, underline, strikethrough, isEmoji)
    End Sub

    ''' <summary>
    ''' Each entry overwrites the result for its location, so with duplicates the last Underline or
    ''' Strikethrough entry wins, and entries with any other location are ignored. If a brush or
    ''' style resolves to Nothing, that field keeps its default.
    ''' </summary>
    Friend Shared Sub CreateDecorations(ByVal t As GraphicsTextPropertiesBase, ByRef underline As DWRITE_TEXT_DECORATION_FORMAT, ByRef strikethrough As DWRITE_TEXT_DECORATION_FORMAT)
        If t.Decorations IsNot Nothing Then
            For Each prop As GraphicsTextDecorationProperties In t.Decorations
                Dim decoration As New DWRITE_TEXT_DECORATION_FORMAT
                decoration.enabled = True
                decoration.location = prop.Location
                If prop.FillBrush IsNot Nothing Then
                    Dim fillBrush As D2D1Brush = CType(prop.FillBrush.GetResource, D2D1Brush)
                    If fillBrush IsNot Nothing Then decoration.fill = fillBrush
                End If
                If prop.StrokeBrush IsNot Nothing Then
                    Dim strokeBrush As D2D1Brush = CType(prop.StrokeBrush.GetResource, D2D1Brush)
                    If strokeBrush IsNot Nothing Then decoration.stroke = strokeBrush
                End If
                If prop.StrokeStyle IsNot Nothing Then
                    Dim strokeStyle As D2D1StrokeStyle = CType(prop.StrokeStyle.GetResource, D2D1StrokeStyle)
                    If strokeStyle IsNot Nothing Then decoration.style = strokeStyle
                End If
                decoration.thickness = prop.StrokeThickness
                If decoration.location = GraphicsTextDecorationLocation.Strikethrough Then
                    strikethrough = decoration
                ElseIf decoration.location = GraphicsTextDecorationLocation.Underline Then
                    underline = decoration
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each resource is created once and then reused, so colours are captured from the fill brush
    ''' at first use and later fill changes are not picked up.
    ''' </summary>
    Protected Sub CreateSelectionResources()
        If m_BackgroundBrush Is Nothing Then
            Dim bp As New GraphicsBrushProperties
            bp.Type = GraphicsBrushType.Solid
            Dim inverted As ColorF = ColorF.Invert(m_Properties.FillBrush.Color)
            ' If the inverted colour is pure white or pure black, mid-grey is used instead.
            If inverted = ColorF.White Or inverted = ColorF.Black Then inverted = New ColorF(0.5F, 0.5F, 0.5F, 1.0F)
            bp.Color = inverted
            m_BackgroundBrush = CType(m_Device.CreateBrush(bp), D2D1Brush)
        End If

        If m_StrokeStyle Is Nothing Then
            Dim dsp As New GraphicsStrokeStyleProperties
            dsp.DashStyle = GraphicsDashStyle.Solid
            m_StrokeStyle = CType(m_Device.CreateStrokeStyle(dsp), D2D1StrokeStyle)
        End If

        If m_ForegroundBrush Is Nothing Then
            Dim bp As New GraphicsBrushProperties
            bp.Type = GraphicsBrushType.Solid
            ' The caret colour matches the text fill colour.
            bp.Color = m_Properties.FillBrush.Color
            m_ForegroundBrush = CType(m_Device.CreateBrush(bp), D2D1Brush)
        End If
    End Sub

    ''' <summary>
    ''' Draws the cached layout, with its selection or caret, at (x, y).
    ''' </summary>
    Public Sub Draw(ByVal x As Single, ByVal y As Single)
        SyncLock m_SyncRoot
            DrawInternal(m_Layout, x, y, True)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The selection is painted before the glyphs so the highlight sits behind the text. Both are
    ''' offset by m_Overhang, and SetLayout must come first so the renderer works on this layout.
    ''' </summary>
    Private Sub DrawInternal(ByVal t As IDWriteTextLayout, ByVal x As Single, ByVal y As Single, ByVal selection As Boolean)
        If m_Renderer IsNot Nothing AndAlso t IsNot Nothing Then
            m_Renderer.SetLayout(t)
            If selection Then DrawSelection(x + m_Overhang.X, y + m_Overhang.Y, t)
            m_Renderer.Draw(t, x + m_Overhang.X, y + m_Overhang.Y)
        End If
    End Sub

    ''' <summary>
    ''' Returns the caret index nearest to v, or 0 if there is no layout or the hit test fails. On
    ''' an STA thread the call is re-run synchronously through the dispatcher and the captured
    ''' result is returned.
    ''' </summary>
    Protected Overrides Function HitTestPosition(ByVal v As GraphicsVector2) As Integer
        If GraphicsDispatcher.IsThreadSTA Then
            Dim pos As Integer = 0
            GraphicsDispatcher.Current.Invoke(Sub()
                                                  pos = HitTestPosition(v)
                                              End Sub)
            Return pos
        Else
            SyncLock m_SyncRoot
            If m_Layout IsNot Nothing Then
                Dim trailingHit As Boolean = False
                Dim isInside As Boolean = False
                Dim ht As New DWRITE_HIT_TEST_METRICS
                If m_Layout.HitTestPoint(v.X, v.Y, trailingHit, isInside, ht) = 0 Then
                    Dim caret As Integer = ht.textPosition
                    ' If the point is outside the text, x at or right of the hit character's left
                    ' edge puts the caret after it, so clicking past a line end lands after its
                    ' last character. Inside the text, the caret moves past the character only
                    ' beyond its midpoint. For example, with left 10 and width 8, x 15 gives
                    ' index+1 and x 13 keeps the index.
                    If isInside = False Then
                        If v.X >= ht.left Then
                            caret += 1
                        End If
                    Else
                        If v.X > ht.left + ht.width / 2 Then
                            caret += 1
                        End If
                    End If
                    Return caret
                End If
            End If
            End SyncLock
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Draws only while Editing. A non-empty selection is filled with hit-test rectangles; an empty
    ''' one draws a caret, but only while m_CursorBlink is False.
    ''' </summary>
    Private Sub DrawSelection(ByVal x As Single, ByVal y As Single, ByVal t As IDWriteTextLayout)
        If Editing Then
            Dim selStart As Integer = SelectionStart
            Dim selLength As Integer = SelectionLength

            If selLength > 0 Then
                Dim maxSelectionRects As Integer = 32
                ' Unmanaged buffer for up to 32 hit-test metrics, freed in the Finally even if
                ' drawing throws.
                Dim ptr As IntPtr = Marshal.AllocCoTaskMem(Marshal.SizeOf(GetType(DWRITE_HIT_TEST_METRICS)) * maxSelectionRects)
                Try
                    Dim actual As UInt32 = 0
                    ' x and y are passed as the origin, so the returned rectangles are already in
                    ' target coordinates. Nothing is drawn unless the call returns 0.
                    If t.HitTestTextRange(selStart, selLength, x, y, ptr, maxSelectionRects, actual) = 0 Then
                        CreateSelectionResources()
                        For i As Integer = 0 To actual - 1
                            ' Reads the i-th structure by stepping the pointer by the marshalled
                            ' struct size.
                            Dim htm As DWRITE_HIT_TEST_METRICS = Marshal.PtrToStructure(New IntPtr(ptr.ToInt64 + (Marshal.SizeOf(GetType(DWRITE_HIT_TEST_METRICS)) * i)), GetType(DWRITE_HIT_TEST_METRICS))
                            Dim br As New D2D1_RECT_F
                            br.left = htm.left
                            br.top = htm.top
                            br.right = htm.left + htm.width
                            br.bottom = htm.top + htm.height
                            m_Device.D2Context.FillRectangle(br, m_BackgroundBrush.Brush)
                        Next
                    End If
                Finally
                    Marshal.FreeCoTaskMem(ptr)
                End Try

            ElseIf m_CursorBlink = False Then
                Dim caretX As Single = 0.0F
                Dim caretY As Single = 0.0F
                Dim ht As New DWRITE_HIT_TEST_METRICS
                ' The metrics are relative to the layout, hence adding x and y. The caret is a
                ' vertical line spanning the height of the character at selStart.
                If t.HitTestTextPosition(selStart, False, caretX, caretY, ht) = 0 Then
                    CreateSelectionResources()

                    Dim start As New D2D1_POINT_2F
                    start.x = ht.left + x
                    start.y = ht.top + y

                    Dim ends As New D2D1_POINT_2F
                    ends.x = ht.left + x
                    ends.y = ht.top + ht.height + y

                    ' A caret at x 0 is moved to x 2 so the 2-wide line centred on it lies
                    ' entirely at non-negative x.
                    If start.x = 0 Then start.x = 2
                    If ends.x = 0 Then ends.x = 2

                    m_Device.D2Context.DrawLine(start, ends, m_ForegroundBrush.Brush, 2, m_StrokeStyle.StrokeStyle)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the caret one line up or down and collapses the selection to it. On an STA thread the
    ''' call is queued asynchronously with BeginInvoke, unlike the synchronous Invoke used
    ''' elsewhere.
    ''' </summary>
    Public Overrides Sub MoveUpDown(ByVal up As Boolean)
        If GraphicsDispatcher.IsThreadSTA = True Then
            GraphicsDispatcher.Current.BeginInvoke(Sub()
                                                       MoveUpDown(up)
                                                   End Sub)
        Else
            SyncLock m_SyncRoot
            Dim t As IDWriteTextLayout = m_Layout
            If t IsNot Nothing Then
                Dim selStart As Integer = SelectionStart
                Dim caretX As Single = 0.0F
                Dim caretY As Single = 0.0F
                Dim ht As New DWRITE_HIT_TEST_METRICS
                ' HitTestTextPosition gives the top-left of the caret's character; shifting y by
                ' that line's height targets the adjacent line.
                If t.HitTestTextPosition(selStart, False, caretX, caretY, ht) = 0 Then
                    If up Then
                        caretY -= ht.height
                    Else
                        caretY += ht.height
                    End If
                    Dim pos As Integer = HitTestPosition(New GraphicsVector2(caretX, caretY))
                    ' HitTestPosition can add 1 and land on the first character of the following
                    ' line. If the result moving up lies lower than the target, step back one. For
                    ' example, with caret top 20 and height 20 the target is y 0; if the hit
                    ' returns a position whose top is 20, pos is decremented.
                    If up AndAlso pos < selStart And pos > 0 Then
                        Dim posY As Single = 0.0F
                        If t.HitTestTextPosition(pos, False, caretX, posY, ht) = 0 AndAlso posY > caretY Then
                            pos -= 1
                        End If
                    End If
                    SetSelection(pos, 0)
                End If
            End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the layout from Text and recomputes overhang and, when autosizing, dimensions, then
    ''' always calls the base, even if layout creation failed and the old layout was kept. On an STA
    ''' thread it re-runs synchronously through the dispatcher.
    ''' </summary>
    Protected Overrides Sub OnTextChanged()
        If GraphicsDispatcher.IsThreadSTA = True Then
            GraphicsDispatcher.Current.Invoke(Sub()
                                                  OnTextChanged()
                                              End Sub)
        Else
            Dim tl As IDWriteTextLayout = Nothing

            Dim width As Single = m_Properties.Width
            Dim height As Single = m_Properties.Height

            Dim trimDimension As Boolean = False

            ' An autosized axis gets an unbounded box so the text's natural extent can be measured
            ' afterwards.
            If m_Properties.AutoSize = GraphicsAutoSize.Width Or m_Properties.AutoSize = GraphicsAutoSize.Size Then
                width = Single.MaxValue
                trimDimension = True

            End If
            If m_Properties.AutoSize = GraphicsAutoSize.Height Or m_Properties.AutoSize = GraphicsAutoSize.Size Then
                height = Single.MaxValue
                trimDimension = True
            End If

            Dim t As String = Text
            Dim tl2 As Integer = 0
            ' Null or empty text builds a zero-length layout.
            If String.IsNullOrEmpty(t) = False Then tl2 = t.Length

            If m_Device.DWFactory.CreateTextLayout(t, tl2, m_Format, width, height, tl) = 0 Then
                SyncLock m_SyncRoot
                    ' Shrinks the font 1 unit at a time until the measured size plus padding fits:
                    ' height always counts, width only when wrapping is off. It stops once the
                    ' size reaches 2. For example, from 12, text too tall at 12 and 11 ends at 10.
                    ' Each pass re-measures through the renderer, and m_Properties.FontSize is
                    ' left unchanged.
                    If m_Properties.AutoSize = GraphicsAutoSize.Overflow Then
                        Dim fs As Single = m_Properties.FontSize
                        While True
                            m_Overhang = CalculateOverhang(tl, m_Properties)
                            Dim dims As GraphicsVector2 = CalculateDimensions(tl, True)
                            Dim p As GraphicsVector2 = GetPadding(tl, m_Properties)
                            dims.X += p.X
                            dims.Y += p.Y
                            If (dims.X > width And m_Properties.WordWrapping = GraphicsWordWrapping.NoWrap) Or dims.Y > height Then
                                If fs > 2.0F Then
                                    fs -= 1
                                    ' Start 0 with length UInt32.MaxValue covers the whole text.
                                    tl.SetFontSize(fs, New DWRITE_TEXT_RANGE With {.length = UInt32.MaxValue})
                                Else
                                    Exit While
                                End If
                            Else
                                Exit While
                            End If
                        End While
                    End If

                    ' The previous layout's COM object is released before the new one replaces it.
                    If m_Layout Is Nothing = False Then Marshal.ReleaseComObject(m_Layout)
                    m_Layout = tl

                    ' Letter spacing is added to the leading and trailing spacing read at position
                    ' 0 and re-applied over the range reported there. The CType performs a COM
                    ' cast, which throws if the layout lacks IDWriteTextLayout1.
                    If m_Properties.LetterSpacing <> 0.0F Then
                        Dim tl1 As IDWriteTextLayout1 = CType(tl, IDWriteTextLayout1)
                        Dim minr As Single = 0.0F
                        Dim maxr As Single = 0.0F
                        Dim mina As Single = 0.0F
                        Dim dtr As New DWRITE_TEXT_RANGE
                        If tl1.GetCharacterSpacing(0, minr, maxr, mina, dtr) = 0 Then
                            minr += m_Properties.LetterSpacing
                            maxr += m_Properties.LetterSpacing
                            tl1.SetCharacterSpacing(minr, maxr, mina, dtr)
                        End If
                    End If

                    ' Recomputed after letter spacing, which can change the glyph extents.
                    m_Overhang = CalculateOverhang(tl, m_Properties)

                    If trimDimension Then
                        ' Uses the full extent including the layout's left and top offsets
                        ' (textAreaOnly False).
                        m_Dimensions = LimitAndRoundDimensions(CalculateDimensions(m_Layout, False))
                    End If

                End SyncLock
            End If
            MyBase.OnTextChanged()
        End If
    End Sub

    ''' <summary>
    ''' Turns a negative overhang on the aligned edge into positive padding, and other alignments
    ''' get zero. For example, top alignment with metrics.top -3 gives padding Y 3. Used only by the
    ''' Overflow shrink loop.
    ''' </summary>
    Private Function GetPadding(ByVal l As IDWriteTextLayout, ByVal props As GraphicsTextProperties) As GraphicsVector2
        Dim offset As GraphicsVector2 = GraphicsVector2.Zero
        Dim metrics As New DWRITE_OVERHANG_METRICS
        If l.GetOverhangMetrics(metrics) = 0 Then
            If props.VerticalAlign = GraphicsVerticalAlign.Bottom And metrics.bottom < 0.0F Then
                offset.Y = -metrics.bottom
            ElseIf props.VerticalAlign = GraphicsVerticalAlign.Top And metrics.top < 0.0F Then
                offset.Y = -metrics.top
            End If

            If props.GetActualTextAlign = GraphicsTextAlign.Right And metrics.right < 0.0F Then
                offset.X = -metrics.right
            ElseIf props.GetActualTextAlign = GraphicsTextAlign.Left And metrics.left < 0.0F Then
                offset.X = -metrics.left
            End If

        End If
        Return offset
    End Function

    ''' <summary>
    ''' Top and left alignment take the edge metric as is, while bottom and right take it negated.
    ''' Without IgnoreOverhang only positive metrics count; with it, any sign is used. Middle and
    ''' centre give 0. For example, left alignment with metrics.left 4 gives X 4, shifting drawing 4
    ''' units right.
    ''' </summary>
    Private Function CalculateOverhang(ByVal l As IDWriteTextLayout, ByVal props As GraphicsTextProperties) As GraphicsVector2
        Dim metrics As New DWRITE_OVERHANG_METRICS
        Dim hr As Integer = l.GetOverhangMetrics(metrics)

        Dim overhang As GraphicsVector2 = GraphicsVector2.Zero
        If hr = 0 Then
            Dim align As GraphicsTextAlign = props.GetActualTextAlign
            Select Case props.VerticalAlign
                Case GraphicsVerticalAlign.Top
                    If props.IgnoreOverhang Then
                        overhang.Y = metrics.top
                    ElseIf metrics.top > 0.0F Then
                        overhang.Y = metrics.top
                    End If
                Case GraphicsVerticalAlign.Bottom
                    If props.IgnoreOverhang Then
                        overhang.Y = -metrics.bottom
                    ElseIf metrics.bottom > 0.0F Then
                        overhang.Y = -metrics.bottom
                    End If
            End Select

            Select Case align
                Case GraphicsTextAlign.Left
                    If props.IgnoreOverhang Then
                        overhang.X = metrics.left
                    ElseIf metrics.left > 0.0F Then
                        overhang.X = metrics.left
                    End If
                Case GraphicsTextAlign.Right
                    If props.IgnoreOverhang Then
                        overhang.X = -metrics.right
                    ElseIf metrics.right > 0.0F Then
                        overhang.X = -metrics.right
                    End If
            End Select

        End If
        Return overhang
    End Function

    ''' <summary>
    ''' Truncates and adds 1 on each axis, so 99.3 becomes 100 and 100.0 becomes 101, then caps each
    ''' axis at 8192.
    ''' </summary>
    Private Function LimitAndRoundDimensions(ByVal d As GraphicsVector2) As GraphicsVector2
        d.X = Math.Truncate(d.X) + 1
        d.Y = Math.Truncate(d.Y) + 1

        If d.X > 8192.0F Then d.X = 8192.0F
        If d.Y > 8192.0F Then d.Y = 8192.0F
        Return d
    End Function

    ''' <summary>
    ''' Renders the layout at the origin in the renderer's test mode, without selection, to collect
    ''' drawn bounds; EndTest sits in Finally so test mode always ends. Each axis takes the larger
    ''' of those bounds and the layout metrics. For example, bounds (120, 30) and metrics (110, 32)
    ''' give (120, 32).
    ''' </summary>
    Private Function CalculateDimensions(ByVal l As IDWriteTextLayout, ByVal textAreaOnly As Boolean) As GraphicsVector2
        Dim overhang As GraphicsVector2 = GraphicsVector2.Zero

        SyncLock m_SyncRoot
            m_Renderer.BeginTest()
            Try
                DrawInternal(l, 0.0F, 0.0F, False)
            Finally
                overhang = m_Renderer.EndTest(textAreaOnly)
            End Try

            Dim dim2 As GraphicsVector2 = GraphicsVector2.Zero
            Dim m As New DWRITE_TEXT_METRICS
            If l.GetMetrics(m) = 0 Then
                If textAreaOnly Then
                    dim2.X = m.widthIncludingTrailingWhitespace
                    dim2.Y = m.height
                Else
                    dim2.X = m.widthIncludingTrailingWhitespace + m.left
                    dim2.Y = m.height + m.top
                End If
            End If
            If dim2.X > overhang.X Then overhang.X = dim2.X
            If dim2.Y > overhang.Y Then overhang.Y = dim2.Y
        End SyncLock

        Return overhang
    End Function

    ''' <summary>
    ''' Releases the format, the layout and the lazily made selection resources under the lock, so
    ''' no draw can use them mid-release, and then runs the base cleanup.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        SyncLock m_SyncRoot
            If m_Format IsNot Nothing Then
                Marshal.ReleaseComObject(m_Format)
                m_Format = Nothing
            End If
            If m_Layout IsNot Nothing Then
                Marshal.ReleaseComObject(m_Layout)
                m_Layout = Nothing
            End If
            If m_BackgroundBrush IsNot Nothing Then
                m_BackgroundBrush.Dispose()
                m_BackgroundBrush = Nothing
            End If
            If m_StrokeStyle IsNot Nothing Then
                m_StrokeStyle.Dispose()
                m_StrokeStyle = Nothing
            End If
            If m_ForegroundBrush IsNot Nothing Then
                m_ForegroundBrush.Dispose()
                m_ForegroundBrush = Nothing
            End If
        End SyncLock
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Returns the size cached by the last autosized text change; it is not recalculated here.
    ''' </summary>
    Public Overrides Function GetDimensions() As GraphicsVector2
        Return m_Dimensions
    End Function
End Class
