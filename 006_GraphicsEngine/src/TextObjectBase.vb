''' <summary>
''' Holds the font, layout, effect and text settings of a text object as named properties and turns
''' their changes into calls to the overridable SetText and ResetText hooks, which this class leaves
''' empty for derived renderers. FormatText applies the TitleFormatter and text effects outside
''' editing and, as a side effect, decides through ConfigureClock whether a composition clock is
''' held; that clock's ticks re-apply formatted text and drive the editing cursor blink in
''' m_CursorBlink. ToProperties and FromProperties convert the settings to and from a
''' GraphicsTextProperties snapshot, which the IGraphicsFont members use to read and write
''' decorations, and the Text value is also published and received as a data item.
''' </summary>
Public Class TextObjectBase
    Inherits StrokeObjectBase
    Implements IGraphicsFont

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' The Text property's initial value is the literal "Text", the same string as its name.
        AddProperty(TEXT_PROPERTY, TEXT_PROPERTY)
        AddProperty(FONT_FAMILY_PROPERTY, "Arial")
        AddProperty(FONT_SIZE_PROPERTY, 36.0F)
        AddProperty(FONT_WEIGHT_PROPERTY, GraphicsFontWeight.Regular)
        AddProperty(FONT_STYLE_PROPERTY, GraphicsFontStyle.Normal)
        AddProperty(FONT_STRETCH_PROPERTY, GraphicsFontStretch.Normal)
        AddProperty(TEXT_ALIGN_PROPERTY, GraphicsTextAlign.Left)
        AddProperty(VERTICAL_ALIGN_PROPERTY, GraphicsVerticalAlign.Top)
        ' Decorations are kept in a single GraphicsPropertiesList that FromProperties clears and
        ' refills rather than replaces.
        AddProperty(TEXT_DECORATIONS_PROPERTY, New GraphicsPropertiesList)
        AddProperty(TEXT_WORD_WRAPPING_PROPERTY, GraphicsWordWrapping.Wrap)
        AddProperty(TEXT_READING_DIRECTION_PROPERTY, GraphicsReadingDirection.LeftToRight)
        AddProperty(TEXT_EFFECT_PROPERTY, GraphicsTextEffect.None)
        AddProperty(TEXT_IGNORE_OVERHANG, False)
        AddProperty(TEXT_LINE_SPACING, 0.0F)
        AddProperty(TEXT_LETTER_SPACING, 0.0F)
        Fill.Color = ColorF.Black
        ' Registers Text as a data item under TEXT_PROPERTY so SetTextData can push later values
        ' to it.
        CreateData(GraphicsDataFlags.None)
        m_Data.Add(TEXT_PROPERTY, GraphicsDataType.Text, Me, Me, Me, TEXT_PROPERTY)
        ' Runs the overridable SetText before a derived class's own constructor code; in
        ' TextObject it returns without effect because m_Text is not yet created.
        SetText(Text)
    End Sub

    Public Const TEXT_PROPERTY As String = "Text"
    Public Const FONT_FAMILY_PROPERTY As String = "FontFamily"
    Public Const FONT_SIZE_PROPERTY As String = "FontSize"
    Public Const FONT_WEIGHT_PROPERTY As String = "FontWeight"
    Public Const FONT_STYLE_PROPERTY As String = "FontStyle"
    Public Const FONT_STRETCH_PROPERTY As String = "FontStretch"
    Public Const TEXT_ALIGN_PROPERTY As String = "TextAlign"
    Public Const VERTICAL_ALIGN_PROPERTY As String = "VerticalAlign"
    Public Const TEXT_DECORATIONS_PROPERTY As String = "TextDecorations"
    Public Const TEXT_WORD_WRAPPING_PROPERTY As String = "TextWordWrapping"
    Public Const TEXT_EFFECT_PROPERTY As String = "TextEffect"
    Public Const TEXT_IGNORE_OVERHANG As String = "IgnoreOverhang"
    Public Const TEXT_LINE_SPACING As String = "LineSpacing"
    Public Const TEXT_LETTER_SPACING As String = "LetterSpacing"
    Public Const TEXT_READING_DIRECTION_PROPERTY As String = "ReadingDirection"

    ''' <summary>
    ''' Obtained from the composition only while editing or formatting is active; assigning Nothing
    ''' also unhooks the ClockTick handler, as WithEvents fields do.
    ''' </summary>
    Private WithEvents m_Clock As GraphicsClock = Nothing
    Private m_Format As New TitleFormatter
    ''' <summary>
    ''' Counts ticks within one blink cycle while editing.
    ''' </summary>
    Private m_SelectionClock As Integer = 0

    Protected Overrides Sub DisposeInternal()
        m_Clock = Nothing
        MyBase.DisposeInternal()
    End Sub

    Private Sub m_Clock_FrameTick(sender As Object, e As System.EventArgs) Handles m_Clock.ClockTick
        ' Re-running SetText each tick lets formatted placeholders refresh; derived SetText
        ' implementations decide whether anything actually changed.
        If m_ClockFormattingText Then
            SetText(Text)
        End If
        If Editing Then
            m_SelectionClock += 1
            ' Starting from 0 with the cursor off, tick 15 turns it on and tick 30 resets the
            ' count and turns it off, giving 15 ticks off and 15 on per cycle.
            If m_SelectionClock = SELECTION_DURATION Then
                m_CursorBlink = True
                Invalidate(InvalidatedType.Render)
            ElseIf m_SelectionClock >= SELECTION_DURATION * 2 Then
                m_SelectionClock = 0
                m_CursorBlink = False
                Invalidate(InvalidatedType.Render)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Half of one blink cycle, counted in clock ticks.
    ''' </summary>
    Private Const SELECTION_DURATION As Integer = 15 ' frames
    Protected m_CursorBlink As Boolean = False

    Property IgnoreOverhang As Boolean
        Set(ByVal value As Boolean)
            GetProperty(TEXT_IGNORE_OVERHANG).Value = value
        End Set
        Get
            Return GetProperty(TEXT_IGNORE_OVERHANG).Value
        End Get
    End Property

    Public Property LineSpacing As Single
        Get
            Return GetPropertySingle(TEXT_LINE_SPACING)
        End Get
        Set(value As Single)
            SetPropertySingle(TEXT_LINE_SPACING, value)
        End Set
    End Property

    Public Property LetterSpacing As Single
        Get
            Return GetPropertySingle(TEXT_LETTER_SPACING)
        End Get
        Set(value As Single)
            SetPropertySingle(TEXT_LETTER_SPACING, value)
        End Set
    End Property

    Public Property TextEffect As GraphicsTextEffect
        Get
            Return GetProperty(TEXT_EFFECT_PROPERTY).Value
        End Get
        Set(value As GraphicsTextEffect)
            GetProperty(TEXT_EFFECT_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Formatting applies only outside editing, to non-null text that contains both "{0:" and "}"
    ''' or when any effect is set; otherwise the input returns unchanged. Either branch also
    ''' reconfigures the clock, so calling this decides whether the clock keeps ticking.
    ''' </summary>
    Protected Function FormatText(input As String) As String
        Dim ef = TextEffect
        If Not Editing AndAlso input IsNot Nothing AndAlso
            ((input.Contains("{0:") And input.Contains("}")) Or ef <> GraphicsTextEffect.None) Then
            ConfigureClock(True)
            input = m_Format.GetFormattedText(input)
            ' ef = (ef Or flag) is true exactly when the flag's bits are already set in ef.
            If ef = (ef Or GraphicsTextEffect.UpperCase) Then
                input = input.ToUpper
            End If
            If ef = (ef Or GraphicsTextEffect.SingleLine) Then
                ' CRLF pairs are replaced first so each becomes one space; "A" CR LF "B" becomes
                ' "A B" rather than getting two spaces.
                input = input.Replace(vbCrLf, " ")
                input = input.Replace(vbCr, " ")
                input = input.Replace(vbLf, " ")
            End If
            Return input
        Else
            ConfigureClock(False)
            Return input
        End If
    End Function

    ''' <summary>
    ''' Holds a clock while Editing or formattingText is true and releases it otherwise, keeping an
    ''' existing clock instead of fetching a new one; the flag is stored for the tick handler.
    ''' </summary>
    Protected Sub ConfigureClock(ByVal formattingText As Boolean)
        If Editing Or formattingText Then
            If m_Clock Is Nothing Then
                m_Clock = m_Composition.GetClock
            End If
        Else
            m_Clock = Nothing
        End If
        Me.m_ClockFormattingText = formattingText
    End Sub

    Private m_ClockFormattingText As Boolean = False

    ''' <summary>
    ''' Writes the snapshot's fields through the property setters, assigning clones of brushes and
    ''' stroke styles rather than t's own instances. Width and Height, which ToProperties includes,
    ''' are not written back.
    ''' </summary>
    Public Overridable Sub FromProperties(t As GraphicsTextProperties)
        FontFamily = t.FontFamily
        FontSize = t.FontSize
        FontWeight = t.FontWeight
        FontStyle = t.FontStyle
        FontStretch = t.FontStretch
        TextAlign = t.TextAlign
        VerticalAlign = t.VerticalAlign
        WordWrapping = t.WordWrapping
        ReadingDirection = t.ReadingDirection
        Fill = t.FillBrush.Clone()
        StrokeBrush = t.StrokeBrush.Clone()
        StrokeThickness = t.StrokeThickness
        StrokeStyle = t.StrokeStyle.Clone()
        TextEffect = t.Effect
        IgnoreOverhang = t.IgnoreOverhang
        LineSpacing = t.LineSpacing
        LetterSpacing = t.LetterSpacing
        Dim decorations = TextDecorations
        ' The existing list is cleared in place, and each decoration property set is converted
        ' into a GraphicsTextDecoration, cloning only the brushes and style that are present.
        decorations.Clear()
        If t.Decorations IsNot Nothing Then
            For Each d In t.Decorations
                Dim gd As New GraphicsTextDecoration()
                gd.Location = d.Location
                If d.FillBrush IsNot Nothing Then
                    gd.FillBrush = d.FillBrush.Clone()
                End If
                If d.StrokeBrush IsNot Nothing Then
                    gd.StrokeBrush = d.StrokeBrush.Clone()
                End If
                If d.StrokeStyle IsNot Nothing Then
                    gd.StrokeStyle = d.StrokeStyle.Clone()
                End If
                gd.StrokeThickness = d.StrokeThickness
                decorations.Add(gd)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds a fresh snapshot from the current property values; the IGraphicsFont decoration
    ''' members and TextObject.CreateText rely on it.
    ''' </summary>
    Public Overridable Function ToProperties() As GraphicsTextProperties
        Dim t = New GraphicsTextProperties(FontFamily, FontSize, FontWeight, FontStyle, FontStretch,
                                StrokeBrush, StrokeStyle, StrokeThickness, Fill,
                                Width, Height)
        t.TextAlign = TextAlign
        t.VerticalAlign = VerticalAlign
        t.WordWrapping = WordWrapping
        t.Effect = TextEffect
        t.IgnoreOverhang = IgnoreOverhang
        t.LineSpacing = LineSpacing
        t.LetterSpacing = LetterSpacing
        t.ImportDecorations(TextDecorations)
        t.ReadingDirection = ReadingDirection
        Return t
    End Function

    Public Property Text As String
        Set(ByVal value As String)
            GetProperty(TEXT_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(TEXT_PROPERTY).Value
        End Get
    End Property

    Public Property FontFamily As String
        Set(ByVal value As String)
            GetProperty(FONT_FAMILY_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(FONT_FAMILY_PROPERTY).Value
        End Get
    End Property

    Public Property FontSize As Single
        Set(ByVal value As Single)
            GetProperty(FONT_SIZE_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(FONT_SIZE_PROPERTY).Value
        End Get
    End Property

    Public Property FontWeight As GraphicsFontWeight
        Set(ByVal value As GraphicsFontWeight)
            GetProperty(FONT_WEIGHT_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(FONT_WEIGHT_PROPERTY).Value
        End Get
    End Property

    Public Property FontStyle As GraphicsFontStyle
        Set(ByVal value As GraphicsFontStyle)
            GetProperty(FONT_STYLE_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(FONT_STYLE_PROPERTY).Value
        End Get
    End Property

    Public Property FontStretch As GraphicsFontStretch
        Set(ByVal value As GraphicsFontStretch)
            GetProperty(FONT_STRETCH_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(FONT_STRETCH_PROPERTY).Value
        End Get
    End Property

    Public Property TextAlign As GraphicsTextAlign
        Set(ByVal value As GraphicsTextAlign)
            GetProperty(TEXT_ALIGN_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(TEXT_ALIGN_PROPERTY).Value
        End Get
    End Property

    Public Property VerticalAlign As GraphicsVerticalAlign
        Set(ByVal value As GraphicsVerticalAlign)
            GetProperty(VERTICAL_ALIGN_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(VERTICAL_ALIGN_PROPERTY).Value
        End Get
    End Property

    Public Property TextDecorations As GraphicsPropertiesList
        Set(ByVal value As GraphicsPropertiesList)
            GetProperty(TEXT_DECORATIONS_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(TEXT_DECORATIONS_PROPERTY).Value
        End Get
    End Property

    Public Property WordWrapping As GraphicsWordWrapping
        Set(ByVal value As GraphicsWordWrapping)
            GetProperty(TEXT_WORD_WRAPPING_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(TEXT_WORD_WRAPPING_PROPERTY).Value
        End Get
    End Property

    Public Property ReadingDirection As GraphicsReadingDirection
        Set(ByVal value As GraphicsReadingDirection)
            GetProperty(TEXT_READING_DIRECTION_PROPERTY).Value = value
        End Set
        Get
            Return GetProperty(TEXT_READING_DIRECTION_PROPERTY).Value
        End Get
    End Property

    ''' <summary>
    ''' Hook for derived classes to apply a new Text value; called from OnPropertyChanged, the
    ''' constructor and every formatting clock tick.
    ''' </summary>
    Protected Overridable Sub SetText(ByVal value As String)

    End Sub

    ''' <summary>
    ''' Hook for derived classes to discard cached layout; called for every property in
    ''' OnPropertyChanged's second case list.
    ''' </summary>
    Protected Overridable Sub ResetText()

    End Sub

    ''' <summary>
    ''' Pushes the value into the Text data item registered in the constructor.
    ''' </summary>
    Protected Overridable Sub SetTextData(ByVal value As String)
        m_Data.UpdateValue(TEXT_PROPERTY, value)
    End Sub

    ''' <summary>
    ''' Text changes go both to SetText and to the Text data item; changes to any listed layout or
    ''' appearance property, including Dimensions, only call ResetText. The base handler runs
    ''' afterwards in both cases.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        Dim p = e.Property
        Select Case p.Name
            Case TEXT_PROPERTY
                SetText(p.Value)
                SetTextData(p.Value)
            Case TEXT_EFFECT_PROPERTY, VERTICAL_ALIGN_PROPERTY, _
                    FONT_FAMILY_PROPERTY, FONT_SIZE_PROPERTY, FONT_WEIGHT_PROPERTY, FONT_STYLE_PROPERTY, _
                    TEXT_ALIGN_PROPERTY, FILL_PROPERTY, _
                    STROKE_BRUSH_PROPERTY, STROKE_STYLE_PROPERTY, STROKE_THICKNESS_PROPERTY, DIMENSIONS_PROPERTY, _
                    TEXT_DECORATIONS_PROPERTY, TEXT_WORD_WRAPPING_PROPERTY, TEXT_READING_DIRECTION_PROPERTY, _
                    FONT_STRETCH_PROPERTY, TEXT_LINE_SPACING, TEXT_LETTER_SPACING, TEXT_IGNORE_OVERHANG
                ResetText()
        End Select
        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Matches items named after this object plus ".Text", so an object named Title1 takes the item
    ''' Title1.Text; assigning Text then runs through OnPropertyChanged, and with several matches
    ''' the last one wins.
    ''' </summary>
    Protected Overridable Sub OnProcessTextData(i() As IGraphicsDataItem)
        For Each d In i
            If d.Name = Name & ".Text" Then
                Text = d.Value
            End If
        Next
    End Sub

    ''' <summary>
    ''' Text data is applied before the base class processes the same items.
    ''' </summary>
    Protected Overrides Sub OnProcessData(i() As IGraphicsDataItem)
        OnProcessTextData(i)
        MyBase.OnProcessData(i)
    End Sub


    Private Function GetDisplayFonts() As GraphicsFontBase() Implements IGraphicsFont.GetDisplayFonts
        Return m_Composition.Device.GetDisplayFonts()
    End Function
    
    ''' <summary>
    ''' These IGraphicsFont members map the interface onto the named properties, so interface writes
    ''' raise the same property changes as direct ones.
    ''' </summary>
    Private Property IFont_Name As String Implements IGraphicsFont.Name
        Get
            Return FontFamily
        End Get
        Set(value As String)
            FontFamily = value
        End Set
    End Property

    Private Property IFont_Size As Single Implements IGraphicsFont.Size
        Get
            Return FontSize
        End Get
        Set(value As Single)
            FontSize = value
        End Set
    End Property

    Private Property IFont_Style As GraphicsFontStyle Implements IGraphicsFont.Style
        Get
            Return FontStyle
        End Get
        Set(value As GraphicsFontStyle)
            FontStyle = value
        End Set
    End Property

    Private Property IFont_Stretch As GraphicsFontStretch Implements IGraphicsFont.Stretch
        Get
            Return FontStretch
        End Get
        Set(value As GraphicsFontStretch)
            FontStretch = value
        End Set
    End Property

    ''' <summary>
    ''' Reports whether any decoration in a fresh ToProperties snapshot has location d.
    ''' </summary>
    Private Property IFont_Decoration(d As GraphicsTextDecorationLocation) As Boolean Implements IGraphicsFont.Decorations
        Get
            Dim p As GraphicsTextProperties = ToProperties()
            If p.Decorations IsNot Nothing Then
                For Each dd In p.Decorations
                    If dd.Location = d Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
        Set(value As Boolean)
            ' Edits a snapshot's decoration list: an existing entry for d is removed when value is
            ' False, a default entry with only Location set is added when value is True and none
            ' exists, and FromProperties then writes the whole snapshot back, reassigning every
            ' text property.
            Dim p As GraphicsTextProperties = ToProperties()
            Dim list As New List(Of GraphicsTextDecorationProperties)
            list.AddRange(p.Decorations)
            Dim found As Boolean = False
            For Each dd In list
                If dd.Location = d Then
                    If Not value Then
                        list.Remove(dd)
                    End If
                    found = True
                    ' Exit For right after Remove stops the loop before the enumerator sees the
                    ' modified list.
                    Exit For
                End If
            Next
            If Not found And value Then
                Dim dp As New GraphicsTextDecorationProperties
                dp.Location = d
                list.Add(dp)
            End If
            p.Decorations = list.ToArray
            FromProperties(p)
        End Set
    End Property

    Private Property IFont_FillColor As ColorF Implements IGraphicsFont.FillColor
        Get
            ' Reads and writes the Fill brush's color in place rather than assigning a new brush.
            Return Fill.Color
        End Get
        Set(value As ColorF)
            Fill.Color = value
        End Set
    End Property

    Public Property Weight As GraphicsFontWeight Implements IGraphicsFont.Weight
        Get
            Return FontWeight
        End Get
        Set(value As GraphicsFontWeight)
            FontWeight = value
        End Set
    End Property

    Private Property IFont_LineSpacing As Single Implements IGraphicsFont.LineSpacing
        Get
            Return LineSpacing
        End Get
        Set(value As Single)
            LineSpacing = value
        End Set
    End Property

    Private Property IFont_LetterSpacing As Single Implements IGraphicsFont.LetterSpacing
        Get
            Return LetterSpacing
        End Get
        Set(value As Single)
            LetterSpacing = value
        End Set
    End Property
End Class
