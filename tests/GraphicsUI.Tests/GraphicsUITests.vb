Imports System.Drawing
Imports System.Windows.Forms
Imports GraphicsEngine
Imports GraphicsUI
Imports Xunit

' Opens windows: run under xvfb-run.
Public Class GraphicsUITests

    ''' <summary>
    ''' Searches nested children as well as direct ones and takes the first match; indexing (0)
    ''' throws when no control has that name.
    ''' </summary>
    Private Shared Function Find(ByVal parent As Control, ByVal name As String) As Control
        Return parent.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub Mouse(ByVal c As Control, ByVal x As Integer, ByVal y As Integer)
        ' Looks up the protected OnMouseDown on the control's runtime type, so the control's own
        ' click handling runs without real mouse input.
        Dim m = c.GetType().GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' The event is a single left click with zero wheel delta, at coordinates relative to the
        ' control.
        m.Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    <Fact>
    Public Sub ColorDialogKeepsControlsInStep()
        Using d As New UIColorDialog()
            Dim changed As Integer = 0
            AddHandler d.ColorChanged, Sub(s, e) changed += 1
            ' Setting Color from code leaves the counter at 0. The hex box shows RRGGBBAA, so
            ' opaque red reads FF0000FF, with hue 0 and saturation 100.
            d.Color = Color.FromArgb(255, 255, 0, 0)
            Assert.Equal(0, changed)
            Assert.Equal("FF0000FF", Find(d, "txtHTML").Text)
            Assert.Equal(0, DirectCast(Find(d, "sliderH"), UIColorSlider).Value)
            Assert.Equal(100, DirectCast(Find(d, "sliderS"), UIColorSlider).Value)

            ' The hex box is parsed back; a half-typed value is ignored.
            Find(d, "txtHTML").Text = "00FF"
            ' "00FF" has only four digits, so it is not taken up and the color stays opaque red.
            Assert.Equal(Color.FromArgb(255, 255, 0, 0).ToArgb(), d.Color.ToArgb())
            Find(d, "txtHTML").Text = "#0000FF80"
            ' "#0000FF80" is accepted with its leading '#': R 0, G 0, B 255, alpha 0x80 = 128. The
            ' sliders follow, with blue at 255 and hue at 240.
            Assert.Equal(Color.FromArgb(128, 0, 0, 255).ToArgb(), d.Color.ToArgb())
            Assert.Equal(255, DirectCast(Find(d, "sliderB"), UIColorSlider).Value)
            Assert.Equal(240, DirectCast(Find(d, "sliderH"), UIColorSlider).Value)

            ' A slider drag recomputes the color and raises ColorChanged once.
            Dim r As UIColorSlider = Find(d, "sliderR")
            ' x sits at Width − 40, which this test expects to map to the top of the red track.
            ' Red becomes 255 while blue 255 and alpha 128 are kept. The counter reaching only 1
            ' shows the two hex edits raised no ColorChanged.
            Mouse(r, 20 + (r.Width - 60), 15)
            Assert.Equal(Color.FromArgb(128, 255, 0, 255).ToArgb(), d.Color.ToArgb())
            Assert.Equal(1, changed)

            ' The palette's third row is the base colors at 50%: its third cell is red (128, 0, 0).
            Mouse(Find(d, "pPalette"), 2 * 18 + 5, 2 * 18 + 5)
            ' Cells are 18 px square, so (2·18+5, 2·18+5) falls 5 px inside column 2, row 2
            ' (zero-based). The picked cell replaces alpha as well, giving 255.
            Assert.Equal(Color.FromArgb(255, 128, 0, 0).ToArgb(), d.Color.ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub RecentColorsPutTheNewestFirstOnce()
        Dim s As String = Nothing
        ' Red is already in the parsed list ("0000FFFF" is blue, "FF0000FF" is red). It moves to
        ' the front instead of being added twice, so two entries remain.
        UIColorHelper.RecentColorsToString(Color.Red, UIColorHelper.RecentColorsFromString("0000FFFF,FF0000FF"), s)
        ' Output entries carry a '#' that the input lacked, and both forms parse.
        Assert.Equal("#FF0000FF,#0000FFFF", s)
        Assert.Equal(Color.Blue.ToArgb(), UIColorHelper.RecentColorsFromString(s)(1).ToArgb())
        ' An empty string parses to an empty list rather than one bad entry.
        Assert.Empty(UIColorHelper.RecentColorsFromString(""))
    End Sub

    <Fact>
    Public Sub FontDialogWritesTheFont()
        ' The factory and instance give a real composition; its first object is a layer the text
        ' object can be created in.
        Using f As New D2DEngine.GDIFactory(New GraphicsRational(25, 1))
            Using i As GraphicsInstance = f.CreateInstance(New GraphicsDocument(640, 360))
                Dim layer As LayerObject = DirectCast(i.Composition.Objects(0), LayerObject)
                Dim t As New TextObject(layer.Composition) With {.Text = "Hi", .FontSize = 20}
                ' The dialog edits the text object through its IGraphicsFont interface, so OK
                ' writes straight into t.
                Dim font As IGraphicsFont = t
                ' The dialog shows a stored spacing of 0 as "1". Since the box is never edited, OK
                ' must leave the stored 0 unchanged.
                font.LineSpacing = 0
                Using d As New frmFontDialog() With {.EditFont = font}
                    ' After Show the font list is filled, so its items can be counted and
                    ' selected.
                    d.Show()
                    Dim fonts As ListView = Find(d, "lstFonts")
                    Assert.True(fonts.Items.Count > 0)
                    Assert.Equal("1", Find(d, "txtLineSpacing").Text)
                    fonts.Items(0).Selected = True
                    Find(d, "txtSize").Text = "48"
                    DirectCast(Find(d, "chkUnderline"), CheckBox).Checked = True
                    DirectCast(Find(d, "lstStyle"), ListBox).SelectedItem = GraphicsFontStyle.Italic.ToString()
                    DirectCast(Find(d, "cmdOK"), Button).PerformClick()
                    ' The chosen item's text must equal the display name built from the font's new
                    ' name and stretch.
                    Assert.Equal(fonts.Items(0).Text, GraphicsFontBase.GetDisplayName(font.Name, font.Stretch))
                End Using
                ' These checks run after the dialog is disposed, showing that OK already wrote
                ' size, underline and style into the font.
                Assert.Equal(48.0F, font.Size)
                Assert.True(font.Decorations(GraphicsTextDecorationLocation.Underline))
                Assert.Equal(GraphicsFontStyle.Italic, font.Style)
                Assert.Equal(0.0F, font.LineSpacing)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RecentFilesKeepTenNewestFirst()
        Dim old As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        ' Points XDG_CONFIG_HOME at a new, empty temp folder for this test only. The Finally
        ' restores the previous value, which may be Nothing.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString()))
        Try
            Dim s As New GraphicsSettings()
            For n As Integer = 1 To 12
                s.AddRecent("/t/" & n & ".gtzip")
            Next
            ' After twelve adds with a cap of ten, the list is 12 down to 3. Re-adding 5 moves it
            ' to the front, giving 5,12,11,10,9,8,7,6,4,3; 2 and 1 are gone.
            s.AddRecent("/t/5.gtzip")
            s.Save()
            ' A fresh GraphicsSettings reads back what Save wrote, so the order and the cap
            ' survive persistence.
            Dim r As String() = New GraphicsSettings().GetRecent()
            Assert.Equal(10, r.Length)
            Assert.Equal("/t/5.gtzip", r(0))
            Assert.Equal("/t/12.gtzip", r(1))
            Assert.DoesNotContain("/t/2.gtzip", r)
        Finally
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", old)
        End Try
    End Sub

End Class
