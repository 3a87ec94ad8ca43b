' Tests render one title through the GDI factory and check the pixels that come out. CreateTitle
' builds a 640x360 document with a red box and white text, both fading in on TransitionIn. The
' tests read that title back in three ways: as a saved PNG snapshot, as a thumbnail, and as frames
' pulled from a memory destination while the storyboard runs. Each test disposes the instance
' inside its factory through nested Using blocks. Destinations are added before the storyboard
' starts and removed before they are disposed.
Imports System.Drawing
Imports System.IO
Imports D2DEngine
Imports GraphicsEngine
Imports Xunit

Public Class D2DEngineTests

    ''' <summary>
    ''' A GDI instance at 25 fps holding a red box at (100, 100, 200 x 100) and, to its right, the
    ''' white text "Hi" at (400, 100); both fade in on TransitionIn.
    ''' </summary>
    Private Shared Function CreateTitle(ByVal f As GDIFactory, ByRef text As TextObject) As GraphicsInstance
        ' DirectCast assumes the new instance's first composition object is a layer, and it throws
        ' if it is not.
        Dim i As GraphicsInstance = f.CreateInstance(New GraphicsDocument(640, 360))
        Dim layer As LayerObject = DirectCast(i.Composition.Objects(0), LayerObject)
        Dim box As New RectangleObject(layer.Composition) With {.Name = "Box1"}
        ' Channels run 0 to 1 with alpha first, so this is opaque red; the snapshot test compares
        ' it with Color.Red.
        box.Fill.Color = ColorF.FromARGB(1, 1, 0, 0)
        box.Location = New GraphicsVector(100, 100, 0)
        box.Dimensions = New GraphicsVector(200, 100, 0)
        layer.Composition.Add(box, True)
        text = New TextObject(layer.Composition) With {.Name = "Text1", .Text = "Hi", .FontFamily = "DejaVu Sans", .FontSize = 60}
        text.Fill.Color = ColorF.White
        text.Location = New GraphicsVector(400, 100, 0)
        text.Dimensions = New GraphicsVector(200, 100, 0)
        layer.Composition.Add(text, True)
        Dim st As GraphicsStoryboard = i.Composition.GetStoryboard(GraphicsEventType.TransitionIn)
        ' Each fade finds its object by name, so these strings must match the Name values set
        ' above.
        For Each n As String In {"Box1", "Text1"}
            Dim fade As GraphicsAnimationBuilder = st.Create("Fade")
            fade.Object = n
            st.Animations.Add(fade)
        Next
        Return i
    End Function

    ''' <summary>
    ''' Only exact ARGB matches count, so anti-aliased glyph edges are left out. Right and Bottom
    ''' are exclusive: (400, 100, 200, 100) scans x 400 to 599 and y 100 to 199, which is 20,000
    ''' pixels.
    ''' </summary>
    Private Shared Function CountColor(ByVal b As Bitmap, ByVal r As Rectangle, ByVal c As Color) As Integer
        Dim n As Integer = 0
        For y As Integer = r.Top To r.Bottom - 1
            For x As Integer = r.Left To r.Right - 1
                If b.GetPixel(x, y).ToArgb = c.ToArgb Then n += 1
            Next
        Next
        Return n
    End Function

    <Fact>
    Public Sub SnapshotShowsRectangleAndText()
        ' The name is unique, so runs cannot collide. The Finally below deletes the file even when
        ' an assertion fails.
        Dim png As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".png")
        Using f As New GDIFactory(New GraphicsRational(25, 1))
            Dim text As TextObject = Nothing
            Using i As GraphicsInstance = CreateTitle(f, text)
                i.SaveSnapshot(png)
            End Using
        End Using
        Try
            ' GDI+ keeps the file locked while the Bitmap lives, so it must be disposed before
            ' File.Delete.
            Using b As New Bitmap(png)
                Assert.Equal(New Size(640, 360), b.Size)
                ' (200, 150) is the centre of the box spanning x 100 to 300 and y 100 to 200. (50,
                ' 50) touches nothing, so a zero alpha there shows a transparent background.
                Assert.Equal(Color.Red.ToArgb, b.GetPixel(200, 150).ToArgb)
                Assert.Equal(0, b.GetPixel(50, 50).A)
                ' The glyphs cover part of the text box, and nothing white lies below it.
                Assert.InRange(CountColor(b, New Rectangle(400, 100, 200, 100), Color.White), 300, 10000)
                Assert.Equal(0, CountColor(b, New Rectangle(400, 220, 200, 100), Color.White))
            End Using
        Finally
            File.Delete(png)
        End Try
    End Sub

    <Fact>
    Public Sub AutoSizedTextTakesItsMeasuredWidth()
        Using f As New GDIFactory(New GraphicsRational(25, 1))
            Dim text As TextObject = Nothing
            Using i As GraphicsInstance = CreateTitle(f, text)
                ' Dimensions.X was 200 before this line. The test relies on the thumbnail render
                ' to lay the text out, which brings the width down to the measured width of "Hi".
                text.AutoSize = GraphicsAutoSize.Width
                i.CreateThumbnail(New GraphicsSize(64, 36), False)
                Assert.InRange(text.Dimensions.X, 40, 120)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MemoryDestinationFramesFollowTheFade()
        Dim alphas As New List(Of Integer)
        Using f As New GDIFactory(New GraphicsRational(25, 1))
            Dim text As TextObject = Nothing
            Using i As GraphicsInstance = CreateTitle(f, text)
                Using m As New GraphicsMemoryDestination(f.Device)
                    ' The destination is added before BeginStoryboard, so it receives the fade
                    ' from its first frame.
                    i.AddDestination(m)
                    Dim t As GraphicsTimeline = i.Composition.BeginStoryboard(GraphicsEventType.TransitionIn)
                    ' Frames come only while something changes, so reading stops with the fade.
                    While alphas.Count < 20 AndAlso (Not t.StoppedOrHolding OrElse m.ReadyCount > 0)
                        ' Each frame is sampled at the box centre. Unlock comes after the Bitmap
                        ' is disposed, which hands the surface back.
                        Using b As Bitmap = GDIHelper.ToBitmap(m.Lock())
                            alphas.Add(b.GetPixel(200, 150).A)
                        End Using
                        m.Unlock()
                    End While
                    ' The destination is detached before its Using disposes it.
                    i.RemoveDestination(m)
                End Using
            End Using
        End Using
        ' The box fades in over one second, so its alpha rises from frame to frame.
        Assert.InRange(alphas.Count, 10, 20)
        ' A low first alpha shows that reading began near the start of the fade.
        Assert.InRange(alphas.First, 0, 100)
        For k As Integer = 1 To alphas.Count - 1
            ' The check is strict, so a repeated or stale frame fails it. The message lists every
            ' alpha seen.
            Assert.True(alphas(k) > alphas(k - 1), String.Join(",", alphas))
        Next
    End Sub

    <Fact>
    Public Sub MemoryDestinationFramesShowAFlyingBoxOnce()
        Dim widths As New List(Of Integer)
        Using f As New GDIFactory(New GraphicsRational(25, 1))
            Dim text As TextObject = Nothing
            Using i As GraphicsInstance = CreateTitle(f, text)
                Dim st As GraphicsStoryboard = i.Composition.GetStoryboard(GraphicsEventType.TransitionIn)
                ' Fly is added alongside the box's Fade on the same TransitionIn storyboard.
                Dim fly As GraphicsAnimationBuilder = st.Create("Fly")
                fly.Object = "Box1"
                st.Animations.Add(fly)
                Using m As New GraphicsMemoryDestination(f.Device)
                    i.AddDestination(m)
                    Dim t As GraphicsTimeline = i.Composition.BeginStoryboard(GraphicsEventType.TransitionIn)
                    ' The pool's surfaces come round again every 5 frames, so a frame drawn over an
                    ' earlier one would show the box twice on the row through it.
                    While widths.Count < 40 AndAlso (Not t.StoppedOrHolding OrElse m.ReadyCount > 0)
                        Using b As Bitmap = GDIHelper.ToBitmap(m.Lock())
                            ' Row 150 is scanned only over x 0 to 399, so the text at x 400 and
                            ' beyond never counts and only the box does.
                            widths.Add(Enumerable.Range(0, 400).Count(Function(x) b.GetPixel(x, 150).A > 0))
                        End Using
                        m.Unlock()
                    End While
                    i.RemoveDestination(m)
                End Using
            End Using
        End Using
        ' One box is about 200 pixels wide, and 202 allows one anti-aliased pixel on each side.
        ' Two copies on one row would exceed that, and the floor of 150 shows that some frame held
        ' most of the box.
        Assert.InRange(widths.Max, 150, 202)
    End Sub

    <Fact>
    Public Sub ThumbnailIsScaledPng()
        Using f As New GDIFactory(New GraphicsRational(25, 1))
            Dim text As TextObject = Nothing
            Using i As GraphicsInstance = CreateTitle(f, text)
                ' The stream must stay open while the Bitmap exists. The sample point (100, 75) is
                ' the box centre at half scale.
                Using s As New MemoryStream(i.CreateThumbnail(New GraphicsSize(320, 180), False)), b As New Bitmap(s)
                    Assert.Equal(New Size(320, 180), b.Size)
                    Assert.Equal(Color.Red.ToArgb, b.GetPixel(100, 75).ToArgb)
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ToColorClampsChannelsToTheValidRange()
        ' The arguments are red, green, blue and alpha. Red -0.5 clamps to 0 and green 2 clamps to
        ' 255. Blue 0.5 gives 127.5, which rounds to 128, and alpha 1 gives 255.
        Dim c As Color = GDIHelper.ToColor(New ColorF(-0.5F, 2, 0.5F, 1))
        Assert.Equal(Color.FromArgb(255, 0, 255, 128), c)
    End Sub

End Class
