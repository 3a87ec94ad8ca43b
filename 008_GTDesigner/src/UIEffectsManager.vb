' Drives a ribbon tab that edits per-object effects (skew, opacity, reflection, shadow, flips,
' mask and crop) on the objects selected in a graphics composition. UpdateUI reads the first
' selected object and pushes its state into the controls, and the control event handlers do the
' reverse, writing control values into every selected object. Effects live in each object's
' Effects list and are found by type and mode, with GetEffect collapsing duplicates so that one
' instance of a kind is kept. The value and selection handlers skip their work while Updating is
' true, so UpdateUI can set controls without the values echoing back to the objects. Undo
' snapshots are taken at the start of each slider drag, or around each discrete change.
Imports System.Drawing
Imports C1.Win.C1Ribbon
Imports GraphicsEngine
Imports GraphicsEngine.Animation
Imports C1.Win.C1Input
Imports System.ComponentModel
Imports System.IO

Public Class UIEffectsManager
    Inherits UIManagerBase

    ''' <summary>
    ''' Skew sliders hold whole-degree angles from -45 to 45 and feed one TransformSkew effect per
    ''' object; m_SkewX_ValueChanged handles both sliders.
    ''' </summary>
    Private WithEvents m_SkewX As UITrackTextBar
    Private WithEvents m_SkewY As UITrackTextBar
    ''' <summary>
    ''' Gallery items carry their preset GraphicsEffectProperties in Tag, which UpdateUI matches
    ''' against and the selection handlers apply.
    ''' </summary>
    Private WithEvents m_ReflectionGallery As RibbonGallery
    Private WithEvents m_ShadowGallery As RibbonGallery
    Private WithEvents m_FlipVertical As RibbonCheckBox
    Private WithEvents m_FlipHorizontal As RibbonCheckBox
    Private WithEvents m_Mask As RibbonMenu
    Private WithEvents m_Opacity As UITrackTextBar
    ''' <summary>
    ''' The crop sliders show the crop Range edges scaled by CROP_MAX, so a stored edge of 0.1
    ''' appears as 10.
    ''' </summary>
    Private WithEvents m_CropX1 As UITrackTextBar
    Private WithEvents m_CropX0 As UITrackTextBar
    Private WithEvents m_CropY0 As UITrackTextBar
    Private WithEvents m_CropY1 As UITrackTextBar
    Private WithEvents m_CropFeather As UITrackTextBar
    Private WithEvents m_CropReset As RibbonButton
    Private WithEvents m_SkewReset As RibbonButton

    Private m_Tab As RibbonTab
    Private m_Preview As GraphicsEngine.GraphicsPreview
    ''' <summary>
    ''' Scale between the 0..1 fractions stored on objects (opacity, crop range) and the 0..100
    ''' slider values; feather is not scaled by it.
    ''' </summary>
    Private Const CROP_MAX As Single = 100.0F

#Region " Init "
    ''' <summary>
    ''' The crop array is read by position: index 0 is X0, 1 is X1, 2 is Y0 and 3 is Y1, so callers
    ''' must pass it in that order.
    ''' </summary>
    Public Sub New(ByVal p As GraphicsEngine.GraphicsPreview, _
                   ByVal t As RibbonTab, _
                   ByVal skewX As UITrackBarControlHost, _
                   ByVal skewY As UITrackBarControlHost, _
                   ByVal mnuref As RibbonGallery, _
                   ByVal shgal As RibbonGallery, _
                   ByVal flipVertical As RibbonCheckBox, _
                   ByVal flipHorizontal As RibbonCheckBox, _
                   ByVal msk As RibbonMenu, _
                   ByVal opacity As UITrackBarControlHost, _
                   ByVal crop() As UITrackTextBar, _
                   ByVal cropFeather As UITrackTextBar, _
                   ByVal cropReset As RibbonButton, _
                   ByVal skewReset As RibbonButton)

        m_Preview = p
        m_Tab = t

        ' The skew and opacity hosts are unwrapped to their inner trackbars so that the WithEvents
        ' fields receive ValueChanged and BeginChange.
        m_SkewX = skewX.Control
        m_SkewY = skewY.Control
        m_Opacity = opacity.Control

        ConfigureTrackbar("X", m_SkewX, -45, 45, 20)
        ConfigureTrackbar("Y", m_SkewY, -45, 45, 20)
        ConfigureTrackbar("", m_Opacity, 0, CROP_MAX, 0)

        m_SkewReset = skewReset
        m_CropReset = cropReset

        'Reflection
        m_ReflectionGallery = mnuref
        ' The galleries are cleared and refilled so their item indices match the preset order
        ' below; UpdateUI relies on NONE_VALUE sitting at index 0 with a depth of zero.
        m_ReflectionGallery.Items.Clear()
        AddReflectionOption(NONE_VALUE, 0.0F)
        AddReflectionOption("Small", 0.25F)
        AddReflectionOption("Half", 0.5F)
        AddReflectionOption("Full", 1.0F)


        'Shadow
        m_ShadowGallery = shgal
        m_ShadowGallery.Items.Clear()
        ' Shadow presets are keyed by offset and blur: zero offset with blur gives a glow, and
        ' positive Y moves the shadow down, as in the 'Bottom' presets at (x, 5).
        AddShadowOption(NONE_VALUE, GraphicsVector2.Zero, 0.0F)
        AddShadowOption("Glow Small", New GraphicsVector2(0, 0), 3.0F)
        AddShadowOption("Glow Medium", New GraphicsVector2(0, 0), 5.0F)
        AddShadowOption("Glow Large", New GraphicsVector2(0, 0), 9.0F)
        AddShadowOption("Bottom Right Sharp", New GraphicsVector2(5.0F, 5.0F), 0.0F)
        AddShadowOption("Bottom Right Smooth", New GraphicsVector2(5.0F, 5.0F), 3.0F)
        AddShadowOption("Bottom Left Sharp", New GraphicsVector2(-5.0F, 5.0F), 0.0F)
        AddShadowOption("Bottom Left Smooth", New GraphicsVector2(-5.0F, 5.0F), 3.0F)
        AddShadowOption("Bottom Sharp", New GraphicsVector2(0.0F, 5.0F), 0.0F)
        AddShadowOption("Bottom Smooth", New GraphicsVector2(0.0F, 5.0F), 3.0F)
        AddShadowOption("Top Sharp", New GraphicsVector2(0.0F, -5.0F), 0.0F)
        AddShadowOption("Top Smooth", New GraphicsVector2(0.0F, -5.0F), 3.0F)

        ' Must run after both galleries are filled, because each preview is rendered from the
        ' item's Tag properties.
        CreatePreviews()
        ' The color picker is appended to the shadow menu after the presets, so its chosen color
        ' reaches SetColor and from there every existing shadow.
        CreateColorPicker(m_ShadowGallery.MenuItems)

        'Flip
        m_FlipVertical = flipVertical
        m_FlipHorizontal = flipHorizontal

        m_Mask = msk

        'crop
        Me.m_CropX0 = crop(0)
        Me.m_CropX1 = crop(1)
        Me.m_CropY0 = crop(2)
        Me.m_CropY1 = crop(3)
        Me.m_CropFeather = cropFeather

        Me.ConfigureTrackbar("X0", Me.m_CropX0, 0, CROP_MAX, 20)
        Me.ConfigureTrackbar("X1", Me.m_CropX1, 0, CROP_MAX, 20)
        Me.ConfigureTrackbar("Y0", Me.m_CropY0, 0, CROP_MAX, 20)
        Me.ConfigureTrackbar("Y1", Me.m_CropY1, 0, CROP_MAX, 20)
        Me.ConfigureTrackbar("Feather", Me.m_CropFeather, 0, CROP_MAX, 50)

        ' Syncs the new controls with whatever is already selected, or disables the tab if nothing
        ' editable is selected.
        UpdateUI()
    End Sub

    ''' <summary>
    ''' Called when a color is picked; only objects that already have a shadow are recolored, and
    ''' the undo flag is not used here.
    ''' </summary>
    Protected Overrides Sub SetColor(ByVal c As ColorF, ByVal undo As Boolean)
        UpdateShadow(c)
    End Sub

    ''' <summary>
    ''' A depth of 0 marks the 'none' preset; SetReflection removes the reflection instead of adding
    ''' one at that depth.
    ''' </summary>
    Private Sub AddReflectionOption(ByVal szName As String, ByVal depth As Single)
        Dim e As GraphicsEffectProperties = GraphicsEffectProperties.Defaults
        e.Depth = depth
        e.Type = GraphicsEffectType.Reflection
        e.Mode = GraphicsEffectMode.Custom
        AddEffectOption(m_ReflectionGallery, szName, e)
    End Sub
    ''' <summary>
    ''' Shadows use Inner mode with black as the starting color; SetShadow later replaces the color
    ''' with the picker's current value.
    ''' </summary>
    Private Sub AddShadowOption(ByVal szName As String, ByVal offset As GraphicsVector2, ByVal blur As Single)

        Dim e As GraphicsEffectProperties = GraphicsEffectProperties.Defaults
        e.Offset = offset
        e.BlurAmount = blur
        e.Type = GraphicsEffectType.Shadow
        e.Mode = GraphicsEffectMode.Inner
        e.Color = ColorF.Black
        AddEffectOption(m_ShadowGallery, szName, e)
    End Sub
    Private Sub AddEffectOption(ByVal g As RibbonGallery, ByVal szName As String, ByVal e As GraphicsEffectProperties)
        With g.Items.Add(szName)
            .Tag = e
        End With
    End Sub


    ''' <summary>
    ''' Renders one thumbnail per gallery item by applying its preset to a throwaway rectangle in
    ''' the preview composition. Shadow previews use a 64x36 plain rectangle, while reflection
    ''' previews use a 48x27 red-to-yellow gradient so the mirrored part is visible. Each temporary
    ''' object is disposed after its thumbnail is taken.
    ''' </summary>
    Private Sub CreatePreviews()

        m_ShadowGallery.ItemSize = New Size(128, 128)
        For Each i As RibbonGalleryItem In m_ShadowGallery.Items
            Using o As New RectangleObject(m_Preview.Composition)
                Dim s As Size = New Size(64, 36)
                o.Dimensions = New GraphicsVector(s.Width, s.Height, 0)
                SetShadow(o, i.Tag)
                Using t As Stream = m_Preview.GetThumbnail(o)
                    ' Image.FromStream needs its stream to stay open, so the decoded image is
                    ' copied into a new Bitmap before the stream and the temporary image are
                    ' disposed.
                    Using bStr As System.Drawing.Image = Bitmap.FromStream(t)
                        i.LargeImage = New Bitmap(bStr)
                    End Using
                End Using
            End Using
        Next

        m_ReflectionGallery.ItemSize = New Size(128, 128)
        For Each i As RibbonGalleryItem In m_ReflectionGallery.Items
            Using o As New RectangleObject(m_Preview.Composition)

                With o.Fill
                    .Type = GraphicsBrushType.LinearGradient

                    .GradientAngle = 45
                    .Stops.Clear()
                    Dim stop1 As New GraphicsGradientStop
                    With stop1
                        .Position = 0
                        .Color = ColorF.Red
                    End With
                    .Stops.Add(stop1)

                    stop1 = New GraphicsGradientStop
                    With stop1
                        .Position = 1
                        .Color = ColorF.Yellow
                    End With
                    .Stops.Add(stop1)
                End With
                Dim s As Size = New Size(48, 27)
                o.Dimensions = New GraphicsVector(s.Width, s.Height, 0)

                SetReflection(o, i.Tag)

                Using t As Stream = m_Preview.GetThumbnail(o)
                    Using img As System.Drawing.Image = Bitmap.FromStream(t)
                        i.LargeImage = New Bitmap(img)
                    End Using
                End Using


            End Using
        Next
    End Sub

    ''' <summary>
    ''' Sets the label text, range and label width of a trackbar; the defaults match the skew range
    ''' of -45 to 45.
    ''' </summary>
    Private Sub ConfigureTrackbar(ByVal name As String, ByVal s As UITrackTextBar, _
                    Optional ByVal min As Single = -45, _
                    Optional ByVal max As Single = 45, _
                    Optional ByVal w As Integer = 20)
        s.Label = name
        s.BackColor = Color.Transparent
        s.tbValue.BackColor = Color.FromArgb(250, 250, 250)
        s.Maximum = max
        s.Minimum = min
        s.lblTitle.Width = w
    End Sub

#End Region

#Region " Effects "

    ''' <summary>
    ''' Scans the list from the end toward the start and keeps the last matching effect in list
    ''' order, removing every earlier duplicate of the same type and mode. Walking backwards keeps
    ''' the lower indices valid while items are removed. Returns Nothing for a null object or when
    ''' no match exists. SyncLock is reentrant on the same thread, so callers that already hold
    ''' SyncRoot can call this.
    ''' </summary>
    Private Function GetEffect(ByVal o As GraphicsObject, ByVal t As GraphicsEffectType, ByVal m As GraphicsEffectMode) As GraphicsEffect
        Dim e As GraphicsEffect = Nothing
        If o IsNot Nothing Then
            SyncLock o.Effects.SyncRoot
                For i As Integer = o.Effects.Count - 1 To 0 Step -1
                    Dim ef As GraphicsEffect = CType(o.Effects(i), GraphicsEffect)
                    If ef.Type = t And ef.Mode = m Then
                        If e Is Nothing Then
                            e = ef
                        Else
                            o.Effects.Remove(ef)
                        End If
                    End If
                Next
            End SyncLock
        End If
        Return e
    End Function

    ''' <summary>
    ''' Removes all effects of the given type and mode; used before adding a fresh shadow or flip so
    ''' at most one of each exists.
    ''' </summary>
    Private Sub RemoveEffects(ByVal o As GraphicsObject, ByVal t As GraphicsEffectType, ByVal m As GraphicsEffectMode)
        If o IsNot Nothing Then
            SyncLock o.Effects.SyncRoot
                For i As Integer = o.Effects.Count - 1 To 0 Step -1
                    Dim ef As GraphicsEffect = CType(o.Effects(i), GraphicsEffect)
                    If ef.Type = t And ef.Mode = m Then
                        o.Effects.Remove(ef)
                    End If
                Next
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Convenience overload that looks up by the type and mode stored in a preset.
    ''' </summary>
    Private Function GetEffect(ByVal o As GraphicsObject, ByVal p As GraphicsEffectProperties) As GraphicsEffect
        Return GetEffect(o, p.Type, p.Mode)
    End Function


    ''' <summary>
    ''' Reflects the first selected object into the controls. Layer objects and an empty selection
    ''' disable the whole tab. With several objects selected, everything shown comes from the first
    ''' one.
    ''' </summary>
    Protected Overrides Sub UpdateUI()
        BeginUpdate()

        Dim o As GraphicsObject = GetFirstObject()

        If o IsNot Nothing AndAlso Not TypeOf o Is LayerObject Then

            m_Tab.Enabled = True

            'skew
            Dim e As GraphicsEffect = Me.GetEffect(o, GraphicsEffectType.TransformSkew, GraphicsEffectMode.Transform)
            If e IsNot Nothing Then
                ' Skew angles are truncated to whole degrees because the sliders hold integers; an
                ' object without a skew effect shows 0 and 0.
                m_SkewX.Value = CInt(e.Angle.X)
                m_SkewY.Value = CInt(e.Angle.Y)
            Else
                m_SkewX.Value = 0
                m_SkewY.Value = 0
            End If

            'opacity
            m_Opacity.Maximum = 100
            ' Opacity 0.35 shows as 35; m_Opacity_ValueChanged divides by 100 to store it back.
            m_Opacity.Value = CInt(o.Opacity * CROP_MAX)

            'reflection
            e = GetEffect(o, GraphicsEffectType.Reflection, GraphicsEffectMode.Custom)
            ' With no reflection, depth 0 selects the NONE_VALUE entry; otherwise a depth of 0.5
            ' selects 'Half'. When no preset depth matches, SelectedIndex is left as it was.
            Dim f As GraphicsEffectProperties = GraphicsEffectProperties.Defaults
            If e IsNot Nothing Then
                f = e.ToProperties
            Else
                f.Depth = 0.0F
            End If
            For i As Integer = 0 To m_ReflectionGallery.Items.Count - 1
                Dim p As GraphicsEffectProperties = CType(m_ReflectionGallery.Items(i).Tag, GraphicsEffectProperties)
                If p.Depth = f.Depth Then
                    m_ReflectionGallery.SelectedIndex = i
                    Exit For
                End If
            Next
            If m_ReflectionGallery.SelectedItem IsNot Nothing Then
                m_ReflectionGallery.Text = m_ReflectionGallery.SelectedItem.Text
            Else
                m_ReflectionGallery.Text = NONE_VALUE
            End If

            'shadow
            e = GetEffect(o, GraphicsEffectType.Shadow, GraphicsEffectMode.Inner)
            ' Shadows match on offset and blur only, not color; offset (5, 5) with blur 3 selects
            ' 'Bottom Right Smooth'. With no shadow, the default properties are compared instead.
            f = GraphicsEffectProperties.Defaults
            If e IsNot Nothing Then
                f = e.ToProperties
            End If
            For i As Integer = 0 To m_ShadowGallery.Items.Count - 1
                Dim p As GraphicsEffectProperties = CType(m_ShadowGallery.Items(i).Tag, GraphicsEffectProperties)
                If p.Offset = f.Offset And p.BlurAmount = f.BlurAmount Then
                    m_ShadowGallery.SelectedIndex = i
                    Exit For
                End If
            Next
            ' The picker shows the shadow's color so that a later pick, or a gallery choice
            ' through GetColorUI, keeps it.
            SetColorUI(f.Color)

            If m_ShadowGallery.SelectedItem IsNot Nothing Then
                m_ShadowGallery.Text = m_ShadowGallery.SelectedItem.Text
            Else
                m_ShadowGallery.Text = NONE_VALUE
            End If

            'flip
            e = GetEffect(o, GraphicsEffectType.FlipVertical, GraphicsEffectMode.Transform)
            If e IsNot Nothing Then
                m_FlipVertical.Checked = True
            Else
                m_FlipVertical.Checked = False
            End If
            e = GetEffect(o, GraphicsEffectType.FlipHorizontal, GraphicsEffectMode.Transform)
            If e IsNot Nothing Then
                m_FlipHorizontal.Checked = True
            Else
                m_FlipHorizontal.Checked = False
            End If

            ' Masks are edited on the first object only, so the menu is disabled for
            ' multi-selection rather than applying one object's mask to others.
            If IsMultiSelect() Then
                If m_Mask.Enabled Then
                    m_Mask.Enabled = False
                End If
            Else
                If Not m_Mask.Enabled Then
                    m_Mask.Enabled = True
                End If
                UpdateMaskText(o)
            End If

            'crop
            Dim c As GraphicsCrop = o.Crop
            ' Range and Feather are read from their static values, not from any animated value; a
            ' range X0 of 0.1 becomes slider 10.
            Dim r As GraphicsRange = CType(c.GetProperty("Range").StaticValue, GraphicsRange)
            Dim f0 As GraphicsRange = CType(c.GetProperty("Feather").StaticValue, GraphicsRange)
            m_CropX0.Value = CInt(r.X0 * CROP_MAX)
            m_CropX1.Value = CInt(r.X1 * CROP_MAX)
            m_CropY0.Value = CInt(r.Y0 * CROP_MAX)
            m_CropY1.Value = CInt(r.Y1 * CROP_MAX)
            ' Feather is shown unscaled and only from its X0 edge, matching the handler that
            ' writes one value to all four edges.
            m_CropFeather.Value = CInt(f0.X0)

        Else
            m_Tab.Enabled = False
        End If

        EndUpdate()

    End Sub

    ''' <summary>
    ''' Shows NONE_VALUE when the mask has no object, the single name when there is one, and the
    ''' first name plus '...' when there are several.
    ''' </summary>
    Private Sub UpdateMaskText(ByVal o As GraphicsObject)
        If o IsNot Nothing Then
            If String.IsNullOrEmpty(o.Mask.Object) Then
                m_Mask.Text = NONE_VALUE
            Else
                Dim r As List(Of String) = o.Mask.GetObjectNames
                If r.Count > 1 Then
                    m_Mask.Text = r(0) & "..."
                Else
                    m_Mask.Text = r(0)
                End If
            End If
        Else
            m_Mask.Text = NONE_VALUE
        End If
    End Sub

    ''' <summary>
    ''' Applies the slider to every selected object, e.g. 35 becomes opacity 0.35. The undo step for
    ''' this drag was already recorded by BeginChange.
    ''' </summary>
    Private Sub m_Opacity_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Opacity.ValueChanged
        If Not Updating Then
            Dim o() As GraphicsObject = GetAllObjects()
            If o IsNot Nothing Then
                For Each oo As GraphicsObject In o
                    oo.Opacity = CSng(m_Opacity.Value / 100)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' One undo entry per drag rather than per value change, so a whole slider drag undoes in a
    ''' single step.
    ''' </summary>
    Private Sub m_Opacity_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Opacity.BeginChange
        AddUndoMulti("Opacity")
    End Sub

    ''' <summary>
    ''' Zeroes the skew angle on each selected object that has a nonzero skew, keeping the effect in
    ''' the list. UpdateUI is called only when something changed so the sliders show 0.
    ''' </summary>
    Private Sub m_SkewReset_Click(sender As System.Object, e As System.EventArgs) Handles m_SkewReset.Click
        Dim o() As GraphicsObject = GetAllObjects()
        If o IsNot Nothing Then
            Dim ef As GraphicsEffectProperties = GraphicsEffectProperties.Defaults
            ef.Type = GraphicsEffectType.TransformSkew
            ef.Mode = GraphicsEffectMode.Transform

            Dim dirty As Boolean = False
            Using CreateUndoMulti("SkewReset")
                For Each oo As GraphicsObject In o
                    Dim e0 As GraphicsEffect = GetEffect(oo, ef)
                    If e0 IsNot Nothing AndAlso e0.Angle <> New GraphicsVector2(0, 0) Then
                        e0.Angle = New GraphicsVector2(0, 0)
                        dirty = True
                    End If
                Next
            End Using
            If dirty Then UpdateUI()
        End If
    End Sub

    ''' <summary>
    ''' Handles both skew sliders and always writes the pair of current values. When both are 0 the
    ''' skew effect is removed. Otherwise the existing effect is updated, or a new one is inserted
    ''' at the front of the list. The nested GetEffect call also drops duplicate skews.
    ''' </summary>
    Private Sub m_SkewX_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_SkewX.ValueChanged, m_SkewY.ValueChanged
        If Not Updating Then
            Dim o() As GraphicsObject = GetAllObjects()
            If o IsNot Nothing Then
                For Each oo As GraphicsObject In o
                    SyncLock oo.Effects.SyncRoot
                        Dim ef As GraphicsEffectProperties = GraphicsEffectProperties.Defaults
                        ef.Type = GraphicsEffectType.TransformSkew
                        ef.Mode = GraphicsEffectMode.Transform
                        ef.Angle = New GraphicsVector2(m_SkewX.Value, m_SkewY.Value)

                        Dim e0 As GraphicsEffect = GetEffect(oo, ef)
                        If ef.Angle.X = 0 And ef.Angle.Y = 0 Then
                            If e0 IsNot Nothing Then
                                oo.Effects.Remove(e0)
                            End If
                        Else
                            If e0 Is Nothing Then
                                e0 = New GraphicsEffect(oo.OwnerComposition)
                                oo.Effects.Insert(0, e0)
                            End If
                            e0.FromProperties(ef)
                        End If
                    End SyncLock
                Next

            End If
        End If
    End Sub

    Private Sub m_SkewX_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_SkewX.BeginChange, m_SkewY.BeginChange
        AddUndoMulti("Skew")
    End Sub

    ''' <summary>
    ''' Applies the chosen reflection preset to every selected object inside one undo entry and
    ''' mirrors the item text into the gallery caption.
    ''' </summary>
    Private Sub m_ReflectionGallery_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ReflectionGallery.SelectedIndexChanged
        If Not Updating Then
            Dim o() As GraphicsObject = GetAllObjects()
            If o IsNot Nothing Then
                Using CreateUndoXMLMulti("Reflection")
                    Dim i As RibbonGalleryItem = CType(Me.m_ReflectionGallery.SelectedItem, RibbonGalleryItem)
                    Dim ef As GraphicsEffectProperties = CType(i.Tag, GraphicsEffectProperties)
                    For Each oo As GraphicsObject In o
                        SetReflection(oo, ef)
                    Next
                    Me.m_ReflectionGallery.Text = i.Text
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' A depth of 0 removes the reflection; any other depth updates the existing one or appends a
    ''' new effect at the end of the list, unlike skew, shadow and flips, which are inserted at the
    ''' front.
    ''' </summary>
    Private Sub SetReflection(ByVal o As GraphicsObject, ByVal d As GraphicsEffectProperties)
        Dim e0 As GraphicsEffect = GetEffect(o, d)
        SyncLock o.Effects.SyncRoot
            If d.Depth = 0 Then
                If e0 IsNot Nothing Then
                    o.Effects.Remove(e0)
                End If
            Else
                If e0 Is Nothing Then
                    e0 = New GraphicsEffect(o.OwnerComposition)
                    o.Effects.Add(e0)
                End If
                e0.FromProperties(d)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Applies the selected shadow preset together with the picker's current color, so changing the
    ''' preset keeps the chosen color.
    ''' </summary>
    Private Sub m_ShadowGallery_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ShadowGallery.SelectedIndexChanged
        If Not Updating Then
            Using CreateUndoXMLMulti("Shadow")
                SetShadow(GetColorUI())
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Copies the selected preset's properties, overrides the color, and rebuilds the shadow on
    ''' every selected object; this path requires a selected gallery item.
    ''' </summary>
    Private Sub SetShadow(ByVal c As ColorF)
        Dim o() As GraphicsObject = GetAllObjects()
        If o IsNot Nothing Then
            Dim i As RibbonGalleryItem = CType(Me.m_ShadowGallery.SelectedItem, RibbonGalleryItem)
            Dim ef As GraphicsEffectProperties = CType(i.Tag, GraphicsEffectProperties)

            ef.Color = c
            For Each oo As GraphicsObject In o
                SetShadow(oo, ef)
            Next

            Me.m_ShadowGallery.Text = i.Text
        End If
    End Sub

    ''' <summary>
    ''' Recolors shadows in place without changing offset or blur, and leaves objects that have no
    ''' shadow unchanged.
    ''' </summary>
    Private Sub UpdateShadow(ByVal c As ColorF)
        Dim o() As GraphicsObject = GetAllObjects()
        If o IsNot Nothing Then
            For Each oo As GraphicsObject In o
                Dim ef As GraphicsEffect = GetEffect(oo, GraphicsEffectType.Shadow, GraphicsEffectMode.Inner)
                If Not ef Is Nothing Then
                    ef.Color = c
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the shadow from scratch: all Inner shadows are removed first, then one is inserted
    ''' at the front unless both offset and blur are zero. The 'None' preset therefore only removes;
    ''' glows with zero offset are still added because their blur is nonzero.
    ''' </summary>
    Private Sub SetShadow(ByVal o As GraphicsObject, ByVal d As GraphicsEffectProperties)
        SyncLock o.Effects.SyncRoot
            RemoveEffects(o, GraphicsEffectType.Shadow, GraphicsEffectMode.Inner)
            If d.Offset <> GraphicsVector2.Zero Or d.BlurAmount <> 0 Then
                Dim e As GraphicsEffect = New GraphicsEffect(o.OwnerComposition)
                e.Type = GraphicsEffectType.Shadow
                e.Mode = GraphicsEffectMode.Inner
                e.Color = d.Color
                e.BlurAmount = d.BlurAmount
                e.Offset = d.Offset
                o.Effects.Insert(0, e)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Shared by both flip checkboxes; the sender decides the flip type. Existing flips of that
    ''' type are removed and one is reinserted at the front when checked, so repeated checks never
    ''' stack.
    ''' </summary>
    Private Sub m_FlipVertical_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FlipVertical.CheckedChanged, m_FlipHorizontal.CheckedChanged
        Dim r As RibbonCheckBox = CType(sender, RibbonCheckBox)
        If Not Updating Then
            Using CreateUndoXMLMulti("Flip")

                Dim t As GraphicsEffectType = GraphicsEffectType.FlipVertical
                If sender Is m_FlipHorizontal Then
                    t = GraphicsEffectType.FlipHorizontal
                End If

                Dim o() As GraphicsObject = GetAllObjects()
                If o IsNot Nothing Then
                    For Each oo As GraphicsObject In o
                        SyncLock oo.Effects.SyncRoot
                            RemoveEffects(oo, t, GraphicsEffectMode.Transform)
                            If r.Checked Then
                                Dim ef As GraphicsEffect = New GraphicsEffect(oo.OwnerComposition)
                                ef.Type = t
                                ef.Mode = GraphicsEffectMode.Transform
                                oo.Effects.Insert(0, ef)
                            End If
                        End SyncLock
                    Next
                End If

            End Using
        End If
    End Sub

    ''' <summary>
    ''' FillObjectMenu rebuilds the object list on each open. The toggles are then pressed to match
    ''' the first object's mask names with m_MaskUpdating set, so MaskItemClick ignores those
    ''' programmatic PressedChanged events. An 'Inverted' toggle is appended last.
    ''' </summary>
    Private Sub m_Mask_DropDown(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Mask.DropDown
        FillObjectMenu(m_Mask, AddressOf MaskItemClick, True)

        Dim o As GraphicsObject = GetFirstObject()
        If o IsNot Nothing Then
            Dim n As List(Of String) = o.Mask.GetObjectNames()
            m_MaskUpdating = True
            Try
                For Each i As RibbonItem In m_Mask.Items
                    If TypeOf i Is RibbonToggleButton Then
                        Dim m As RibbonToggleButton = CType(i, RibbonToggleButton)
                        If n.Contains(m.Text) Then
                            m.Pressed = True
                        Else
                            m.Pressed = False
                        End If
                    End If
                Next
            Finally
                m_MaskUpdating = False
            End Try
            m_Mask.Items.Add(New RibbonSeparator)
            Dim b As New RibbonToggleButton
            b.Text = "Inverted"
            ' Gives the 'Inverted' toggle a non-null Tag, because MaskItemClick treats a toggle
            ' with a null Tag as an object name to add or remove.
            b.Tag = New Object
            b.Pressed = o.Mask.Inverted
            AddHandler b.PressedChanged, AddressOf MaskItemClick
            m_Mask.Items.Add(b)
        End If
    End Sub
    ''' <summary>
    ''' True only while the dropdown syncs the toggle states; MaskItemClick returns immediately
    ''' while it is set.
    ''' </summary>
    Private m_MaskUpdating As Boolean = False
    ''' <summary>
    ''' Edits the first selected object's mask. A toggle with a null Tag adds or removes the object
    ''' named by its text; the tagged toggle sets Inverted; any other sender must be a RibbonButton,
    ''' and only the NONE_VALUE button clears the mask. Each change is its own undo entry.
    ''' </summary>
    Private Sub MaskItemClick(ByVal sender As Object, ByVal e As System.EventArgs)
        If m_MaskUpdating Then Return
        Dim o As GraphicsObject = GetFirstObject()
        If o IsNot Nothing Then
            If TypeOf sender Is RibbonToggleButton Then
                Dim b As RibbonToggleButton = CType(sender, RibbonToggleButton)
                If b.Tag Is Nothing Then
                    Using CreateUndoXML("Mask")
                        If b.Pressed Then
                            o.Mask.AddObject(b.Text)
                        Else
                            o.Mask.RemoveObject(b.Text)
                        End If
                        UpdateMaskText(o)

                    End Using
                Else
                    Using CreateUndoXML("MaskInverted")
                        If b.Pressed Then
                            o.Mask.Inverted = True
                        Else
                            o.Mask.Inverted = False
                        End If
                    End Using
                End If
            Else
                Dim b As RibbonButton = CType(sender, RibbonButton)

                Using CreateUndoXML("Mask")
                    If b.Text = NONE_VALUE Then
                        o.Mask.Object = Nothing
                        UpdateMaskText(o)
                    End If
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resets Range and Feather to their default values on each selected object where either
    ''' differs. Both are written even when only one changed, all within one undo entry, and
    ''' UpdateUI refreshes the sliders only if an object changed.
    ''' </summary>
    Private Sub m_CropReset_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CropReset.Click
        Dim dirty As Boolean = False
        Dim o() As GraphicsObject = GetAllObjects()
        If o IsNot Nothing Then
            Using CreateUndoMulti("CropReset")
                For Each oo As GraphicsObject In o
                    Dim cc As GraphicsCrop = oo.Crop
                    Dim pr0 As GraphicsProperty = cc.GetProperty("Range")
                    Dim pf0 As GraphicsProperty = cc.GetProperty("Feather")
                    Dim r0 As GraphicsRange = CType(pr0.StaticValue, GraphicsRange)
                    Dim fr0 As GraphicsRange = CType(pr0.DefaultValue, GraphicsRange)
                    Dim f0 As GraphicsRange = CType(pf0.StaticValue, GraphicsRange)
                    Dim ff0 As GraphicsRange = CType(pf0.DefaultValue, GraphicsRange)
                    If r0 <> fr0 Or f0 <> ff0 Then
                        pr0.Value = fr0
                        pf0.Value = ff0
                        dirty = True
                    End If
                Next
            End Using

        End If

        If dirty Then
            UpdateUI()
        End If
    End Sub

    ''' <summary>
    ''' Shared by the four edge sliders and the feather slider; each edge slider rewrites only its
    ''' own edge of the current static range, so the other three edges are kept. A slider value of
    ''' 25 on X0 stores 0.25.
    ''' </summary>
    Private Sub m_CropX0_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CropX1.ValueChanged, _
                                                                                                    m_CropFeather.ValueChanged, _
                                                                                                    m_CropY1.ValueChanged, _
                                                                                                    m_CropX0.ValueChanged, m_CropY0.ValueChanged
        If Not Updating Then
            Dim o() As GraphicsObject = GetAllObjects()
            If o IsNot Nothing Then
                Dim p As UITrackTextBar = CType(sender, UITrackTextBar)
                Dim v As Single = p.Value / CROP_MAX
                For Each oo As GraphicsObject In o


                    Dim cc As GraphicsCrop = oo.Crop

                    Dim pp As GraphicsRange = CType(cc.GetProperty("Range").StaticValue, GraphicsRange)
                    Dim r As GraphicsRange = pp

                    If sender Is Me.m_CropX0 Then
                        r.X0 = v
                        cc.Range = r
                    ElseIf sender Is Me.m_CropX1 Then
                        r.X1 = v
                        cc.Range = r

                    ElseIf sender Is Me.m_CropY0 Then
                        r.Y0 = v
                        cc.Range = r

                    ElseIf sender Is Me.m_CropY1 Then
                        r.Y1 = v
                        cc.Range = r

                    Else
                        ' Feather skips the CROP_MAX scaling: a slider value of 8 is stored as 8
                        ' on all four feather edges.
                        v = p.Value
                        Dim f As GraphicsRange = CType(cc.GetProperty("Feather").StaticValue, GraphicsRange)
                        f.X0 = v
                        f.X1 = v
                        f.Y0 = v
                        f.Y1 = v
                        cc.Feather = f

                    End If

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' One undo entry per drag across all five crop sliders, matching the opacity and skew sliders.
    ''' </summary>
    Private Sub m_CropX0_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CropX0.BeginChange, m_CropFeather.BeginChange, m_CropX1.BeginChange, _
                                                                                                m_CropY0.BeginChange, m_CropY1.BeginChange
        AddUndoMulti("Crop")
    End Sub


#End Region

    ''' <summary>
    ''' Refreshes the recent-colors list each time the shadow menu opens, so the picker shows the
    ''' current colors.
    ''' </summary>
    Private Sub m_ShadowGallery_DropDown(sender As System.Object, e As System.EventArgs) Handles m_ShadowGallery.DropDown
        Me.UpdateRecentColors()
    End Sub
End Class
