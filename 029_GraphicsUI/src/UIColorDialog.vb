' A color chooser that keeps one current color in m_Color and mirrors it across RGBA sliders, HSV
' sliders, a color box, a preview image, a hex text box and two palettes. Each input handler first
' writes m_Color from its own control, then refreshes the other controls through the Update
' routines between BeginUpdate and EndUpdate, so handlers that check IsUpdating skip those
' programmatic writes. The Color property and UpdateAll refresh every control from m_Color. The
' recent-colors palette is rebuilt whenever RecentColors is assigned.
Imports System.ComponentModel

Public Class UIColorDialog

    Private m_Color As Color

    Public Event ColorChanged(sender As Object, e As EventArgs)
    ''' <summary>
    ''' Nesting counter for BeginUpdate and EndUpdate. The hex box and HSV slider handlers check it,
    ''' so text written by UpdateHTML and values written by UpdateHSV are not parsed back.
    ''' </summary>
    Private m_Updating As Integer = 0

    ''' <summary>
    ''' Hidden from the designer's property grid; assigning the array immediately rebuilds the
    ''' recent palette, and Nothing leaves it empty.
    ''' </summary>
    <Browsable(False)> _
    Public Property RecentColors() As Color()
        Get
            Return m_RecentColors
        End Get
        Set(ByVal value As Color())
            m_RecentColors = value
            FillCustomPalette()
        End Set
    End Property

    ''' <summary>
    ''' Every BeginUpdate must be matched by an EndUpdate, or IsUpdating stays true and user edits
    ''' to the hex box and HSV sliders are ignored.
    ''' </summary>
    Private Sub BeginUpdate()
        m_Updating += 1
    End Sub

    Private Sub EndUpdate()
        m_Updating -= 1
    End Sub

    Private Function IsUpdating() As Boolean
        If (m_Updating > 0) Then Return True
        Return False
    End Function

    Protected Sub OnColorChanged()
        RaiseEvent ColorChanged(Me, EventArgs.Empty)
    End Sub

    Private Sub FillCustomPalette()
        ' Colors are added in array order; once the palette reports six or more rows, a new row is
        ' started after each further color.
        pRecent.Clear()

        If Not m_RecentColors Is Nothing Then
            For Each c As Color In m_RecentColors
                AddPalette(c, pRecent)
                If pRecent.RowCount >= 6 Then
                    pRecent.AddNewRow()
                End If
            Next
        End If

    End Sub

    Private Sub AddPalette(ByVal c As Color, ByVal p As UIColorPalette)
        p.AddColor(c)
    End Sub

    ''' <summary>
    ''' Builds five rows of the thirteen base colors: unchanged, scaled to 75% and 50%, then lifted
    ''' by 25% and 50% of full intensity.
    ''' </summary>
    Private Sub FillPalette()
        pPalette.Clear()

        For Each c As Color In m_PrimaryColors
            AddPalette(c, pPalette)
        Next
        pPalette.AddNewRow()

        For Each c As Color In m_PrimaryColors
            AddPalette(SetBrightness(c, 0.75F), pPalette)
        Next
        pPalette.AddNewRow()

        For Each c As Color In m_PrimaryColors
            AddPalette(SetBrightness(c, 0.5F), pPalette)
        Next
        pPalette.AddNewRow()

        For Each c As Color In m_PrimaryColors
            AddPalette(AddBrightness(c, 0.25F), pPalette)
        Next
        pPalette.AddNewRow()

        For Each c As Color In m_PrimaryColors
            AddPalette(AddBrightness(c, 0.5F), pPalette)
        Next


    End Sub

    ''' <summary>
    ''' Multiplies each channel and clamps to 0..255; the result is opaque. For example (255,128,0)
    ''' at 0.75 gives (191.25,96,0), stored as (191,96,0).
    ''' </summary>
    Private Function SetBrightness(ByVal c As Color, ByVal brightness As Single) As Color
        Dim rgb As Single() = {c.R, c.G, c.B}

        For i As Integer = 0 To rgb.Length - 1
            Dim val As Single = rgb(i) * brightness
            If (val > 255) Then val = 255
            If (val < 0) Then val = 0
            rgb(i) = val
        Next
        Return Color.FromArgb(rgb(0), rgb(1), rgb(2))
    End Function

    ''' <summary>
    ''' Adds brightness times 255 to each channel and clamps. For example (255,128,0) plus 0.25 adds
    ''' 63.75, giving (255,192,64) after clamping and rounding.
    ''' </summary>
    Private Function AddBrightness(ByVal c As Color, ByVal brightness As Single) As Color
        Dim rgb As Single() = {c.R, c.G, c.B}

        For i As Integer = 0 To rgb.Length - 1
            Dim val As Single = rgb(i) + (brightness * 255)
            If (val > 255) Then val = 255
            If (val < 0) Then val = 0
            rgb(i) = val
        Next
        Return Color.FromArgb(rgb(0), rgb(1), rgb(2))
    End Function

    Private m_PrimaryColors As Color() = New Color() {Color.Black, Color.FromArgb(128, 128, 128), Color.FromArgb(255, 0, 0), Color.FromArgb(255, 128, 0), Color.FromArgb(255, 255, 0), Color.FromArgb(128, 255, 0), Color.FromArgb(0, 255, 0), Color.FromArgb(0, 255, 128), Color.FromArgb(0, 255, 255), Color.FromArgb(0, 128, 255), Color.FromArgb(0, 0, 255), Color.FromArgb(128, 0, 255), Color.FromArgb(255, 0, 255)}
    Private m_PalettePosition As Point
    Private m_RecentColors As Color()

    Public Sub New()
        InitializeComponent()
        ' Syncs the controls with the initial color before the fixed palette is built; the picker
        ' image is scaled only when it is exactly 24 by 24.
        UpdateAll()
        FillPalette()

        Dim i = cmdColorPicker.Image
        If Not i Is Nothing Then
            If i.Size = New Size(24, 24) Then
                cmdColorPicker.Image = DPIHelper.ScaleImage(i)
            End If
        End If
    End Sub

    ''' <summary>
    ''' All four RGBA sliders share this handler, so the color is rebuilt from all of them whichever
    ''' one moved.
    ''' </summary>
    Private Sub sliderR_ValueChanged(sender As Object, e As EventArgs) Handles sliderR.ValueChanged, sliderG.ValueChanged, sliderB.ValueChanged, sliderA.ValueChanged
        Dim c As Color
        c = Color.FromArgb(sliderA.Value, sliderR.Value, sliderG.Value, sliderB.Value)
        m_Color = c

        BeginUpdate()
        UpdateHSV()
        UpdateBox()
        UpdateColor()
        UpdateHTML()
        EndUpdate()

        OnColorChanged()
    End Sub


    Private Sub UpdateHSV()
        Dim ctx As HSVA = HSVA.FromColor(m_Color)
        ' Hue goes to the slider as is, while saturation and value are fractions scaled to 0..100,
        ' so S = 0.5 becomes 50.
        sliderH.Value = ctx.H
        sliderS.Value = ctx.S * 100
        sliderV.Value = ctx.V * 100
    End Sub

    Private Sub UpdateRGBA()
        sliderR.Value = m_Color.R
        sliderG.Value = m_Color.G
        sliderB.Value = m_Color.B
        sliderA.Value = m_Color.A
    End Sub

    Private Sub UpdateBox()
        cColorBox.Color = m_Color
    End Sub

    Private Sub UpdateColor()
        ' Reuses the existing preview bitmap and creates one sized to the control only when none
        ' is set yet.
        Dim b As Bitmap = pctColor.BackgroundImage
        If b Is Nothing Then b = New Bitmap(pctColor.Size.Width, pctColor.Size.Height)
        UIColorHelper.CreateColorPreview(m_Color, b)
        pctColor.BackgroundImage = b
        pctColor.Invalidate()

        pPalette.SelectedColor = m_Color
        pRecent.SelectedColor = m_Color
    End Sub

    Private Sub UpdateHTML()
        Dim s As String
        s = UIColorHelper.ToRGBA(m_Color)
        SetHTMLText(s)
    End Sub

    Private Sub SetHTMLText(ByVal value As String)
        value = FormatHTMLText(value)
        ' Writing only on a real difference avoids needless TextChanged events, and the caret is
        ' put back at the end when it was there, since assigning Text moves it.
        If Not txtHTML.Text = value Then
            Dim setPos As Boolean
            setPos = False
            If txtHTML.SelectionStart = txtHTML.TextLength Then setPos = True
            txtHTML.Text = value
            If setPos = True Then txtHTML.SelectionStart = txtHTML.TextLength
        End If
    End Sub

    Private Function FormatHTMLText(ByVal value As String) As String
        ' Only one leading '#' is removed.
        If value.StartsWith("#") Then value = value.Substring(1)
        Return value
    End Function

    Private Sub sliderH_ValueChanged(sender As Object, e As EventArgs) Handles sliderH.ValueChanged, sliderV.ValueChanged, sliderS.ValueChanged
        ' Ignores values written while the controls are being synced.
        If IsUpdating() Then Exit Sub

        ' Starts from the current color's HSVA and replaces only H, S and V, turning slider
        ' percentages back into fractions, so 75 becomes 0.75.
        Dim ctx As HSVA = HSVA.FromColor(m_Color)
        ctx.H = sliderH.Value
        ctx.V = sliderV.Value / 100.0F
        ctx.S = sliderS.Value / 100.0F
        m_Color = ctx.ToColor()

        BeginUpdate()
        UpdateRGBA()
        UpdateBox()
        UpdateColor()
        UpdateHTML()
        EndUpdate()

        OnColorChanged()
    End Sub


    Private Sub cColorBox_ColorChanged(sender As Object, e As EventArgs) Handles cColorBox.ColorChanged
        m_Color = cColorBox.Color
        BeginUpdate()
        UpdateRGBA()
        UpdateHSV()
        UpdateColor()
        UpdateHTML()
        EndUpdate()

        OnColorChanged()
    End Sub

    Property Color() As Color
        Get
            Return m_Color
        End Get
        Set(ByVal value As Color)
            ' Assigning the same color does nothing, and this setter itself does not raise
            ' ColorChanged.
            If value <> m_Color Then
                m_Color = value
                UpdateAll()
            End If
        End Set
    End Property

    Private Sub UpdateAll()
        BeginUpdate()
        UpdateRGBA()
        UpdateHSV()
        UpdateBox()
        UpdateColor()
        UpdateHTML()
        EndUpdate()
    End Sub

    Private Sub pPalette_ColorChanged(sender As Object, e As EventArgs) Handles pPalette.ColorChanged, pRecent.ColorChanged
        Dim p As UIColorPalette
        p = sender
        ' Routes the palette's selection through the Color property, so picking the color already
        ' shown has no effect.
        Color = sender.SelectedColor
    End Sub

    Private Sub txtHTML_TextChanged(sender As Object, e As EventArgs) Handles txtHTML.TextChanged
        If IsUpdating() Then Exit Sub

        Try
            Dim c As Color
            ' Text that does not parse throws and is swallowed below, so half-typed values leave
            ' the current color as it is.
            c = UIColorHelper.FromRGBA(txtHTML.Text)
            If Not c = m_Color Then
                m_Color = c
                BeginUpdate()
                UpdateRGBA()
                UpdateHSV()
                UpdateBox()
                UpdateColor()
                ' Rewrites the box through the formatter, for example dropping a typed '#', while
                ' the update counter blocks re-entry.
                SetHTMLText(txtHTML.Text)
                EndUpdate()
            End If
        Catch ex As Exception

        End Try

    End Sub

#Region "ColorPicker"
    Private Sub cmdColorPicker_Click(sender As Object, e As EventArgs) Handles cmdColorPicker.Click
        Try
            Dim cp As New ScreenColorPicker()
            Dim c As Color
            c = cp.Run()
            ' A Transparent result from the screen picker is treated as no choice and leaves the
            ' color unchanged; errors from the picker are swallowed.
            If Not c = Color.Transparent Then
                m_Color = c
                UpdateAll()
                OnColorChanged()
            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region

End Class
