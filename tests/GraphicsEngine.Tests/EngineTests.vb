' Exercises the engine on DummyFactory, which renders nothing. Most tests build a 1920x1080
' GraphicsComposition whose first object is a layer. Objects go into that layer's composition
' through Layer, and Frames advances the clock and renders n times, which is when queued data and
' animations take effect. Other tests use smaller types on their own: GraphicsDrag,
' GraphicsProperty with disposable values, GraphicsText editing through a subclass with fake hit
' testing, and GraphicsMemoryDestination locking across two threads.
Imports System.IO
Imports GraphicsEngine
Imports Xunit

' The engine's jobs on its own null device (DummyFactory); a frame is what GraphicsInstance.Render
' does: tick the clock, then render the objects.
Public Class EngineTests
    ''' <summary>
    ''' Each frame ticks first and then renders, so animation progress counts ticks.
    ''' </summary>
    Private Shared Sub Frames(ByVal c As GraphicsComposition, ByVal n As Integer)
        For i As Integer = 1 To n
            c.GetClock().Tick()
            c.RenderObjects()
        Next
    End Sub

    ''' <summary>
    ''' The cast throws unless object 0 is a LayerObject, as it is in a new document here.
    ''' </summary>
    Private Shared Function Layer(ByVal c As GraphicsComposition) As GraphicsCompositionRenderBase
        Return CType(c.Objects(0), LayerObject).Composition
    End Function

    <Fact>
    Public Sub TitleDocumentSavesAndOpensAsXmlAndZip()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(dir)
        Dim png As String = Path.Combine(dir, "logo.png"), xml As String = Path.Combine(dir, "t.xml"), zip As String = Path.Combine(dir, "t.zip")
        Try
            ' Writes a short byte sequence as logo.png, so the image has a source file to load.
            File.WriteAllBytes(png, {137, 80, 78, 71})
            Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
                Dim t As New TextObject(Layer(c)) With {.Name = "Title1", .Text = "Hello"}
                Layer(c).Add(t, False)
                Dim r As New RectangleObject(Layer(c)) With {.Name = "Box1"}
                r.Fill.Color = ColorF.Blue
                Layer(c).Add(r, False)
                ' The logo goes into the top-level composition c, not the layer.
                Dim img As New ImageObject(c) With {.Name = "Logo"}
                CType(img.Bitmap, GraphicsBitmapSource).Source = png
                c.Add(img, False)
                ' A Fade builder on the TransitionIn storyboard targets Box1 by name, and it is
                ' saved with the title.
                Dim st As GraphicsStoryboard = c.GetStoryboard(GraphicsEventType.TransitionIn)
                Dim b As GraphicsAnimationBuilder = st.Create("Fade")
                b.Object = "Box1"
                st.Animations.Add(b)
                ' One render starts the image load, and WaitForImage allows up to 5 seconds for
                ' it.
                c.RenderObjects()
                Assert.True(CType(img.Bitmap, GraphicsBitmapSource).WaitForImage(5000))
                c.ToDocument().Save(xml)
                c.ToZip(True).Save(zip)
            End Using
            ' The source image is deleted before reopening, so the zip pass shows the image loads
            ' from the zip's own copy.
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
                        ' The XML keeps the absolute source path unchanged.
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
            ' These are created with the layer composition but only belong to it after Add.
            Dim t As New TextObject(lc) With {.Name = "Title1"}
            Dim r As New RectangleObject(lc) With {.Name = "Box1"}
            Dim e As New EllipseObject(lc)
            Dim i As New ImageObject(lc) With {.Name = "Logo1"}
            For Each o As GraphicsObject In {t, r, e, i}
                lc.Add(o, False)
            Next
            ' Names are unique within the composition, so a taken name throws. CreateUniqueName
            ' turns Box1 into Box2, with e passed as the object being renamed.
            Assert.Throws(Of GraphicsException)(Sub() e.Name = "Box1")
            e.Name = lc.CreateUniqueName("Box1", e)
            Assert.Equal("Box2", e.Name)

            ' After the adds the order is t, r, e, i. MoveToBack(i) gives i, t, r, e, and
            ' MoveToFront(t) gives i, r, e, t.
            lc.MoveToBack(i)
            lc.MoveToFront(t)
            Assert.Same(i, lc(0))
            Assert.Same(t, lc(3))

            r.Dimensions = New GraphicsVector(100, 50)
            ' Right alignment of a 100-wide box in a 1920 width puts it at 1920 - 100 = 1820.
            Assert.Equal(1820.0F, lc.Align(GraphicsAlign.Right, r.Bounds).X)
            ' Fill docking makes the ellipse span the full width. After Resize it follows the new
            ' size, checked to 2 decimals.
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
            ' Changes between BeginUpdate and EndUpdate are held back; t.Text stays "Old" until
            ' frames run.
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
            ' After 31 frames Fade is roughly midway. Forty more finish it at full opacity, and
            ' the timeline stops.
            Frames(c, 31)
            Assert.InRange(r.Opacity, 0.45F, 0.55F)
            Frames(c, 40)
            Assert.Equal(1.0F, r.Opacity)
            Assert.Equal(GraphicsTimelineState.Stopped, c.TimelineState)

            ' A separate timeline on the same clock, so Frames on the composition drives it as
            ' well. With Hold, the value left after 40 frames is the To vector.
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
            ' Begin opens a named step, Add records r's Location before the change, and Commit
            ' closes the step. Undo restores the value on the same object instance.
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

    <Fact>
    Public Sub SavedDocumentLoadsWithAFileXmlReader()
        ' A unique temp name, deleted in Finally even if saving fails.
        Dim xml As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        Try
            Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
                Layer(c).Add(New TextObject(Layer(c)) With {.Name = "Title1", .Text = "Hello"}, False)
                c.ToDocument().Save(xml)
            End Using
            ' A plain XmlDocument loads the saved file, and the text value appears in it.
            Dim d As New Xml.XmlDocument()
            d.Load(xml)
            Assert.Contains("Hello", d.OuterXml)
        Finally
            File.Delete(xml)
        End Try
    End Sub

    <Fact>
    Public Sub DataBatchWaitsForARunningDataChangeIn()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim t As New TextObject(Layer(c)) With {.Name = "Title1", .Text = "Old"}
            Layer(c).Add(t, False)
            Dim r As New RectangleObject(Layer(c)) With {.Name = "Box1"}
            Layer(c).Add(r, False)
            Dim st As GraphicsStoryboard = c.GetStoryboard(GraphicsEventType.DataChangeIn)
            Dim b As GraphicsAnimationBuilder = st.Create("Fade")
            b.Object = "Box1"
            st.Animations.Add(b)
            ' The DataChangeIn storyboard is already running when the update arrives. The test
            ' only checks that the update has been applied once 200 frames have run.
            c.BeginStoryboard(GraphicsEventType.DataChangeIn)
            Frames(c, 2)
            Dim d As IGraphicsData = c.GetData()
            d.BeginUpdate()
            d.GetItem("Title1.Text").Value = "New"
            d.EndUpdate()
            Frames(c, 200)
            Assert.Equal("New", t.Text)
        End Using
    End Sub

    <Fact>
    Public Sub DragDeltasAddUpToThePointerMove()
        Dim g As New GraphicsDrag()
        ' Move receives absolute positions 0.6, 1.2 up to 3.0 and returns the delta from the
        ' previous call. The five deltas add up exactly to the final X of 3.0.
        g.Begin(New GraphicsVector2(0, 0), False)
        Dim sum As Single = 0
        For i As Integer = 1 To 5
            sum += g.Move(New GraphicsVector2(0.6F * i, 0)).X
        Next
        Assert.Equal(3.0F, sum)
    End Sub

    <Fact>
    Public Sub ClickInCreateModeLeavesNoUndoStep()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim ed As GraphicsEditor = Layer(c).Editor
            ed.CreateObject = "Rectangle"
            ' A click with no drag in create mode makes no object and leaves neither a pending nor
            ' a recorded undo step.
            ed.MouseDown(New GraphicsVector2(10, 10), False, False)
            ed.MouseUp(False, False)
            Assert.Equal(0, Layer(c).Count)
            Assert.Null(c.Undo.Pending)
            Assert.Empty(c.Undo.GetItems())
        End Using
    End Sub

    ''' <summary>
    ''' Counts Dispose calls per instance. = and &lt;&gt; compare identity, so two Res values are
    ''' equal only when they are the same object.
    ''' </summary>
    Private Class Res
        Implements IDisposable
        Public Disposed As Integer
        Public Sub Dispose() Implements IDisposable.Dispose
            Disposed += 1
        End Sub
        Public Shared Operator =(ByVal a As Res, ByVal b As Res) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(ByVal a As Res, ByVal b As Res) As Boolean
            Return a IsNot b
        End Operator
    End Class

    ''' <summary>
    ''' Always active; its event is never raised.
    ''' </summary>
    Private Class Source
        Implements IChangeSource
        Public Event ActiveChanged(sender As Object, e As EventArgs) Implements IChangeSource.ActiveChanged
        Public Function IsActive() As Boolean Implements IChangeSource.IsActive
            Return True
        End Function
    End Class

    <Fact>
    Public Sub PropertyDisposesEachReplacedValueOnce()
        Dim x As New Res(), a As New Res(), b As New Res(), d1 As New Res(), d2 As New Res()
        ' The owner is Nothing and the initial value is x. Replacing the value through Value
        ' leaves x undisposed. Replacing d1 through SetValue with a source disposes d1 at once.
        ' After p.Dispose, each of the five values has been disposed exactly once.
        Dim p As New GraphicsProperty(Nothing, "P", x)
        p.Value = a
        p.Value = b
        Assert.Equal(0, x.Disposed)
        Dim src As New Source()
        p.SetValue(d1, src)
        p.SetValue(d2, src)
        Assert.Equal(1, d1.Disposed)
        p.Dispose()
        For Each v As Res In {x, a, b, d1, d2}
            Assert.Equal(1, v.Disposed)
        Next
    End Sub

    <Fact>
    Public Sub PropertyReferenceFollowsANewObject()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim r1 As New RectangleObject(Layer(c)) With {.Name = "Box1"}
            Dim r2 As New RectangleObject(Layer(c)) With {.Name = "Box2"}
            Layer(c).Add(r1, False)
            Layer(c).Add(r2, False)
            Dim a As New GraphicsAnimation(c)
            a.Object = "Box1"
            a.Property = "Location"
            ' Changing Object after Property resolves CurrentProperty again against the new
            ' object.
            a.Object = "Box2"
            Assert.Same(r2.GetProperty("Location"), a.CurrentProperty)
        End Using
    End Sub

    ''' <summary>
    ''' The clipboard is a string field, so Paste works without a system clipboard, and cursor
    ''' changes are ignored.
    ''' </summary>
    Private Class ClipUI
        Inherits GraphicsUserInterface
        Private m_Clip As String = ""
        Public Overrides Sub SetCursor(c As GraphicsCursor)
        End Sub
        Public Overrides Function GetClipboard() As String
            Return m_Clip
        End Function
        Public Overrides Sub SetClipboard(value As String)
            m_Clip = value
        End Sub
    End Class

    ''' <summary>
    ''' Starts in edit mode. HitTestPosition maps a point's X straight to a character index, and
    ''' Changes counts selection-change notifications.
    ''' </summary>
    Private Class EditText
        Inherits GraphicsText
        Public Changes As Integer
        Public Sub New(ByVal s As String)
            MyBase.New(Nothing)
            Text = s
            BeginEdit(GraphicsVector2.Zero)
        End Sub
        Public Overrides Function GetDimensions() As GraphicsVector2
            Return GraphicsVector2.Zero
        End Function
        Protected Overrides Function HitTestPosition(ByVal v As GraphicsVector2) As Integer
            Return CInt(v.X)
        End Function
        Protected Overrides Sub OnSelectionChanged()
            Changes += 1
        End Sub
    End Class

    <Fact>
    Public Sub TextEditsKeepCaretPairsAndSelection()
        Dim u As New ClipUI()
        Dim cp As New GraphicsClipboard()
        cp.SetText("XY")
        cp.ToClipboard(u)
        Dim t As New EditText("abc")
        ' Pasting into "abc" gives "XY" with the caret at 2, so the paste replaced the existing
        ' text.
        t.Paste(u)
        Assert.Equal("XY", t.Text)
        Assert.Equal(2, t.SelectionStart)

        ' A high and a low surrogate sit at indices 1 and 2. Delete at caret 1 removes both
        ' halves, leaving "ab".
        t = New EditText("a" & ChrW(&HD83D) & ChrW(&HDE00) & "b")
        t.SetSelection(1, 0)
        t.CommandPress(u, GraphicsCommandKey.Delete)
        Assert.Equal("ab", t.Text)

        ' The caret sits on the LF, between CR and LF. Backspace removes the whole CRLF, so "ab" &
        ' vbCrLf & "cd" becomes "abcd", and this also works when the pair opens the text.
        For Each s As String In {"ab" & vbCrLf & "cd", vbCrLf & "cd"}
            t = New EditText(s)
            t.SetSelection(s.IndexOf(vbLf), 0)
            t.KeyPress(u, ChrW(8))
            Assert.Equal(s.Replace(vbCrLf, ""), t.Text)
        Next

        t = New EditText("abcdef")
        ' The drag goes from index 2 to 4 and then back to 0. The selection start follows to 0
        ' with exactly one more change notification.
        t.MouseDown(New GraphicsVector2(2, 0))
        t.MouseMove(New GraphicsVector2(4, 0))
        Dim n As Integer = t.Changes
        t.MouseMove(New GraphicsVector2(0, 0))
        Assert.Equal(0, t.SelectionStart)
        Assert.Equal(n + 1, t.Changes)
    End Sub

    Private Class LayoutText
        Inherits TextObject
        ''' <summary>
        ''' Counts ResetText calls, so the test sees exactly one rebuild when IgnoreOverhang is set.
        ''' </summary>
        Public Resets As Integer
        Public Sub New(ByVal c As GraphicsCompositionBase)
            MyBase.New(c)
        End Sub
        Protected Overrides Sub ResetText()
            Resets += 1
            MyBase.ResetText()
        End Sub
    End Class

    <Fact>
    Public Sub IgnoreOverhangRebuildsTheText()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim t As New LayoutText(Layer(c))
            Dim n As Integer = t.Resets
            t.IgnoreOverhang = True
            Assert.Equal(n + 1, t.Resets)
        End Using
    End Sub

    <Fact>
    Public Sub CropKeepsTheLayerContentInPlace()
        Using f As New DummyFactory(), c As New GraphicsComposition(f.Device, New GraphicsDocument(1920, 1080))
            Dim l As LayerObject = CType(c.Objects(0), LayerObject)
            ' Unlocked so the layer can be moved to (100,50), with the rectangle at (20,30) and
            ' sized 60x40.
            l.Locked = False
            l.X = 100
            l.Y = 50
            Dim r As New RectangleObject(l.Composition) With {.Name = "Box1"}
            r.Location = New GraphicsVector(20, 30, 0)
            r.Dimensions = New GraphicsVector(60, 40, 0)
            l.Composition.Add(r, False)
            ' Cropping moves the layer onto its content: 100+20=120, 50+30=80. The rectangle moves
            ' to X 0, and the layer takes the rectangle's width of 60, so the content stays in
            ' place.
            l.CropLayer()
            Assert.Equal(120.0F, l.X)
            Assert.Equal(80.0F, l.Y)
            Assert.Equal(0.0F, r.X)
            Assert.Equal(60.0F, l.Width)
        End Using
    End Sub
    <Fact>
    Public Sub MemoryDestinationLockWaitsForTheNextFrame()
        Using f As New DummyFactory(), m As New GraphicsMemoryDestination(f.Device)
            Dim sp As New GraphicsSurfaceProperties() With {.Size = New GraphicsSize(8, 8)}
            Using rt As New GraphicsRenderTarget(f.Device.CreateSurface(sp), GraphicsQuality.High, GraphicsAlphaType.Premultiplied)
                ' After two frames and two Lock/Unlock pairs, the next Lock waits for the task's
                ' frame 200 ms later and returns the 8x8 surface size. late.Wait ends the task
                ' before rt is disposed.
                m.FrameRendered(rt)
                m.FrameRendered(rt)
                For i As Integer = 1 To 2
                    m.Lock()
                    m.Unlock()
                Next
                Dim late As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub()
                                                                                 Threading.Thread.Sleep(200)
                                                                                 m.FrameRendered(rt)
                                                                             End Sub)
                Assert.Equal(New GraphicsSize(8, 8), m.Lock().Size)
                m.Unlock()
                late.Wait()
            End Using
        End Using
    End Sub
End Class
