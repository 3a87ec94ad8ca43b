Imports System.IO
Imports GraphicsEngine
Imports Xunit

' The engine's jobs on its own null device (DummyFactory); a frame is what GraphicsInstance.Render
' does: tick the clock, then render the objects.
Public Class EngineTests
    Private Shared Sub Frames(ByVal c As GraphicsComposition, ByVal n As Integer)
        For i As Integer = 1 To n
            c.GetClock().Tick()
            c.RenderObjects()
        Next
    End Sub

    Private Shared Function Layer(ByVal c As GraphicsComposition) As GraphicsCompositionRenderBase
        Return CType(c.Objects(0), LayerObject).Composition
    End Function

    <Fact>
    Public Sub TitleDocumentSavesAndOpensAsXmlAndZip()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim png As String = Path.Combine(dir, "logo.png"), xml As String = Path.Combine(dir, "t.xml"), zip As String = Path.Combine(dir, "t.zip")
        Try
            File.WriteAllBytes(png, {137, 80, 78, 71})
            Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
                Dim t As New TextObject(Layer(c)) With {.Name = "Title1", .Text = "Hello"}
                Layer(c).Add(t, False)
                Dim r As New RectangleObject(Layer(c)) With {.Name = "Box1"}
                r.Fill.Color = ColorF.Blue
                Layer(c).Add(r, False)
                Dim img As New ImageObject(c) With {.Name = "Logo"}
                CType(img.Bitmap, GraphicsBitmapSource).Source = png
                c.Add(img, False)
                Dim st As GraphicsStoryboard = c.GetStoryboard(GraphicsEventType.TransitionIn)
                Dim b As GraphicsAnimationBuilder = st.Create("Fade")
                b.Object = "Box1"
                st.Animations.Add(b)
                c.RenderObjects()
                Assert.True(CType(img.Bitmap, GraphicsBitmapSource).WaitForImage(5000))
                c.ToDocument().Save(xml)
                c.ToZip(True).Save(zip)
            End Using
            File.Delete(png)

            For Each p As String In {xml, zip}
                Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, f.OpenDocument(p))
                    Assert.Equal("Hello", CType(c.FindObject("Title1"), TextObject).Text)
                    Assert.True(CType(c.FindObject("Box1"), RectangleObject).Fill.Color = ColorF.Blue)
                    Assert.Equal("Fade", c.GetStoryboard(GraphicsEventType.TransitionIn).GetAnimationBuildersForObject("Box1")(0).XMLAttribute.TypeName)
                    Dim src As GraphicsBitmapSource = CType(c.FindObject("Logo"), ImageObject).Bitmap
                    If p = zip Then
                        ' The zip carries the bitmap under a generalised name, so it loads without the file.
                        Assert.EndsWith("\logo.png", src.Source)
                        c.RenderObjects()
                        Assert.True(src.WaitForImage(5000))
                    Else
                        Assert.Equal(png, src.Source)
                    End If
                End Using
            Next
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub CompositionIsBuiltInCode()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim lc As GraphicsCompositionRenderBase = Layer(c)
            Dim t As New TextObject(lc) With {.Name = "Title1"}
            Dim r As New RectangleObject(lc) With {.Name = "Box1"}
            Dim e As New EllipseObject(lc)
            Dim i As New ImageObject(lc) With {.Name = "Logo1"}
            For Each o As GraphicsObject In {t, r, e, i}
                lc.Add(o, False)
            Next
            Assert.Throws(Of GraphicsException)(Sub() e.Name = "Box1")
            e.Name = lc.CreateUniqueName("Box1", e)
            Assert.Equal("Box2", e.Name)

            lc.MoveToBack(i)
            lc.MoveToFront(t)
            Assert.Same(i, lc(0))
            Assert.Same(t, lc(3))

            r.Dimensions = New GraphicsVector(100, 50)
            Assert.Equal(1820.0F, lc.Align(GraphicsAlign.Right, r.Bounds).X)
            e.Dock(GraphicsDock.Fill)
            Assert.Equal(1920.0F, e.Dimensions.X)

            c.Resize(New GraphicsSize(1280, 720))
            Assert.Equal(1280.0F, e.Dimensions.X, 2)
            Assert.Equal(720.0F, e.Dimensions.Y, 2)
        End Using
    End Sub

    <Fact>
    Public Sub NamedFormatGivesItsSize()
        Assert.Equal(New GraphicsSize(1920, 1080), GraphicsHelper.GetSizeFromFormat(GraphicsFormat.FullHD))
        Assert.Equal(New GraphicsSize(3840, 2160), GraphicsHelper.GetSizeFromFormat(GraphicsFormat.UHD2160))
    End Sub

    <Fact>
    Public Sub DataUpdateIsAppliedOnLaterFrames()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim t As New TextObject(Layer(c)) With {.Name = "Title1", .Text = "Old"}
            Layer(c).Add(t, False)
            Dim d As IGraphicsData = c.GetData()
            d.BeginUpdate()
            d.GetItem("Title1.Text").Value = "Breaking"
            d.EndUpdate()
            Assert.Equal("Old", t.Text)
            Frames(c, 3)
            Assert.Equal("Breaking", t.Text)
        End Using
    End Sub

    <Fact>
    Public Sub StoryboardAndTimelineAnimateFromTheClock()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim r As New RectangleObject(Layer(c)) With {.Name = "Box1"}
            Layer(c).Add(r, False)
            Dim st As GraphicsStoryboard = c.GetStoryboard(GraphicsEventType.TransitionIn)
            Dim b As GraphicsAnimationBuilder = st.Create("Fade")
            b.Object = "Box1"
            st.Animations.Add(b)

            c.BeginStoryboard(GraphicsEventType.TransitionIn)
            Frames(c, 31)
            Assert.InRange(r.Opacity, 0.45F, 0.55F)
            Frames(c, 40)
            Assert.Equal(1.0F, r.Opacity)
            Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)

            Dim tl As New GraphicsTimeline(c.GetClock(), GraphicsEventType.Page1)
            Dim a As New GraphicsAnimation(c)
            a.Object = "Box1"
            a.Property = "Location"
            a.From = New GraphicsVector(0, 0, 0)
            a.To = New GraphicsVector(100, 50, 0)
            a.StopPosition = 0.5F
            a.PostAction = GraphicsAnimationAction.Hold
            tl.Animations.Add(a)
            tl.Begin()
            Frames(c, 40)
            Assert.True(r.Location = New GraphicsVector(100, 50, 0))
        End Using
    End Sub

    <Fact>
    Public Sub EditIsUndoneAndRedone()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim r As New RectangleObject(Layer(c)) With {.Name = "Box1"}
            Layer(c).Add(r, False)
            Dim before As GraphicsVector = r.Location
            c.Undo.Begin("Move")
            c.Undo.Add(r, "Location")
            r.Location = New GraphicsVector(10, 20, 0)
            c.Undo.Commit()

            c.Undo.Undo()
            Assert.True(r.Location = before)
            Assert.Same(r, c.FindObject("Box1"))
            c.Undo.Redo()
            Assert.True(r.Location = New GraphicsVector(10, 20, 0))
        End Using
    End Sub
End Class
