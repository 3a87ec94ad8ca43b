' UI tests for the designer's main window, frmmain, driven through reflection because the controls
' and handlers they touch are private. The constructor points XDG_CONFIG_HOME at a temp directory
' and fills GTMain's licensing, factory, UI device and preview, taking the device from the
' factory. It then builds, starts and shows the form, and Dispose undoes this in reverse. Member
' reads a property or field by name, CallPrivate invokes a method chosen by its arguments' runtime
' types, and Mouse feeds a control's protected OnMouse handlers. Instance and Layer reach the open
' title and its first layer.
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GraphicsEngine
Imports GTDesigner
Imports Xunit

' Opens the designer's window: run under xvfb-run. Recent files go to a temp XDG_CONFIG_HOME.
Public Class GTDesignerTests
    Implements IDisposable

    ''' <summary>
    ''' Instance plus Public and NonPublic lets reflection find private controls and handlers;
    ''' shared members are not searched.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic
    Private m_Form As frmmain
    ''' <summary>
    ''' Created in the constructor and deleted in Dispose. The recent-file settings read back by
    ''' GraphicsSettings land here through XDG_CONFIG_HOME.
    ''' </summary>
    Private m_Dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    ''' <summary>
    ''' Starts the designer as GTMain does, with the GDI renderer.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(m_Dir)
        ' This is process-wide and set before the form is built.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", m_Dir)
        GTMain.Licensing = New GraphicsLicensing()
        GTMain.Factory = New D2DEngine.GDIFactory(New GraphicsRational(25, 1))
        GTMain.UIDevice = GTMain.Factory.Device
        GTMain.Preview = New GraphicsPreview(GTMain.UIDevice)
        m_Form = New frmmain()
        m_Form.Startup()
        m_Form.Show()
        ' Pumps the pending window messages once, so the shown form has handled them before a test
        ' measures controls such as pctPreview.
        Application.DoEvents()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Marks the title saved, so closing asks nothing.
        Instance.Composition.Undo.Checkpoint()
        m_Form.Close()
        ' The form is disposed before its settings directory is removed.
        m_Form.Dispose()
        Directory.Delete(m_Dir, True)
    End Sub

    ''' <summary>
    ''' Properties are tried before fields. If the name matches neither, GetField returns Nothing
    ''' and the call fails with a NullReferenceException.
    ''' </summary>
    Private Function Member(name As String) As Object
        Dim p As PropertyInfo = GetType(frmmain).GetProperty(name, Flags)
        If p IsNot Nothing Then Return p.GetValue(m_Form)
        Return GetType(frmmain).GetField(name, Flags).GetValue(m_Form)
    End Function

    ''' <summary>
    ''' The overload is chosen from each argument's runtime type, so a Nothing argument fails at
    ''' a.GetType().
    ''' </summary>
    Private Sub CallPrivate(name As String, ParamArray args As Object())
        GetType(frmmain).GetMethod(name, Flags, Nothing, args.Select(Function(a) a.GetType()).ToArray(), Nothing).Invoke(m_Form, args)
    End Sub

    ''' <summary>
    ''' what is "Down", "Move" or "Up". The event is a single left-button click with no wheel delta,
    ''' and the protected handler is invoked directly instead of through real input.
    ''' </summary>
    Private Shared Sub Mouse(c As Control, what As String, x As Integer, y As Integer)
        c.GetType().GetMethod("OnMouse" & what, Flags).Invoke(c, New Object() {New MouseEventArgs(MouseButtons.Left, 1, x, y, 0)})
    End Sub

    Private ReadOnly Property Instance As GraphicsInstance
        Get
            ' Read on every access, so after CreateNew or OpenDocument it returns the newly opened
            ' title.
            Return Member("m_Instance")
        End Get
    End Property

    Private Function Layer() As LayerObject
        ' The drawing tool puts new shapes inside the composition of this first top-level layer.
        Return Instance.Composition.Objects.OfType(Of LayerObject)().First()
    End Function

    <Fact>
    Public Sub StartsWithNewFullHDTitleInStandardMode()
        Assert.Contains("Standard", m_Form.Text)
        Assert.EndsWith(" - Untitled", m_Form.Text)
        Assert.Equal(New GraphicsSize(1920, 1080), Instance.Size)
        ' Animations and PSD import stay off without a licence file.
        Assert.False(DirectCast(Member("cmdImportPSD"), C1.Win.C1Ribbon.RibbonItem).Enabled)
        Assert.False(DirectCast(Member("rStoryboards"), C1.Win.C1Ribbon.RibbonItem).Enabled)
    End Sub

    <Fact>
    Public Sub DrawsARectangleWithTheToolThenUndoesAndRedoesIt()
        ' Clicking the tool sets the editor's CreateObject. The drag then spans 80 by 60 pixels
        ' around the preview's centre.
        DirectCast(Member("toolRectangle"), ToolStripButton).PerformClick()
        Assert.Equal("Rectangle", Layer().Composition.Editor.CreateObject)
        Dim p As Control = Member("pctPreview")
        Dim c As New Drawing.Point(p.Width \ 2, p.Height \ 2)
        Mouse(p, "Down", c.X - 40, c.Y - 30)
        Mouse(p, "Move", c.X + 40, c.Y + 30)
        Mouse(p, "Up", c.X + 40, c.Y + 30)
        Dim r As RectangleObject = Layer().Composition.Objects.OfType(Of RectangleObject)().Single()
        ' The drawn size depends on how the preview maps pixels to the title, so only a lower
        ' bound is checked. Once drawn, the cursor tool is checked again.
        Assert.True(r.Width > 10 AndAlso r.Height > 10)
        Assert.True(DirectCast(Member("toolCursor"), ToolStripButton).Checked)

        ' Ctrl+Z and Ctrl+Y reach the undo stack through the main window's keys.
        Dim press = Sub(k As Char) GetType(frmmain).GetMethod("frmmain_KeyPress", Flags).Invoke(m_Form, New Object() {m_Form, New KeyPressEventArgs(k)})
        press(ChrW(26))
        Assert.Empty(Layer().Composition.Objects.OfType(Of RectangleObject)())
        press(ChrW(25))
        Assert.Single(Layer().Composition.Objects.OfType(Of RectangleObject)())
    End Sub

    <Fact>
    Public Sub SaveOnPromptUsesTheOpenFileAndACancelledDialogStops()
        ' Answers Yes to the question and cancels any file dialog.
        Dim answer As New Timer With {.Interval = 100}
        AddHandler answer.Tick, Sub()
                                    ' ToArray copies the list, because closing forms changes
                                    ' OpenForms during the loop.
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                                        If f IsNot m_Form Then f.DialogResult = If(f.GetType().Name = "MessageBoxForm", DialogResult.Yes, DialogResult.Cancel)
                                    Next
                                End Sub
        Dim p As Control = Member("pctPreview")
        Dim draw = Sub()
                       DirectCast(Member("toolRectangle"), ToolStripButton).PerformClick()
                       Mouse(p, "Down", p.Width \ 2 - 40, p.Height \ 2 - 30)
                       Mouse(p, "Move", p.Width \ 2 + 40, p.Height \ 2 + 30)
                       Mouse(p, "Up", p.Width \ 2 + 40, p.Height \ 2 + 30)
                   End Sub
        answer.Start()
        Try
            draw()
            ' The title is untitled, so Yes leads to a save dialog. The dialog is cancelled, and
            ' PromptSave returns False.
            Assert.False(m_Form.PromptSave())
            Dim file As String = Path.Combine(m_Dir, "title.gtxml")
            ' This gives the title a file name. The file is then deleted, so its later existence
            ' shows that the prompt saved again.
            CallPrivate("SaveDocument", file)
            IO.File.Delete(file)
            draw()
            ' With a file name known, Yes saves straight to it without a dialog and returns True.
            Assert.True(m_Form.PromptSave())
            Assert.True(IO.File.Exists(file))
        Finally
            ' Disposing in Finally stops the answering timer even when an assert fails.
            answer.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SavesAndReopensZipAndXmlAndListsThemAsRecent()
        ' Box1 is added directly, with no undo step, as the content each save must keep.
        Dim r As New RectangleObject(Layer().Composition) With {.Name = "Box1"}
        r.Dimensions = New GraphicsVector(200, 100, 0)
        Layer().Composition.Add(r, False)
        ' Each pass saves, switches to a new 720p title, reopens the file, and checks that the
        ' size and Box1 came back. The .gtxml pass saves the title just reopened from the zip.
        For Each ext As String In New String() {".gtzip", ".gtxml"}
            Dim file As String = Path.Combine(m_Dir, "title" & ext)
            CallPrivate("SaveDocument", file)
            Assert.True(IO.File.Exists(file))
            Assert.EndsWith(" - title" & ext, m_Form.Text)
            CallPrivate("CreateNew", GraphicsFormat.HD720)
            Assert.Equal(New GraphicsSize(1280, 720), Instance.Size)
            CallPrivate("OpenDocument", file)
            Assert.Equal(New GraphicsSize(1920, 1080), Instance.Size)
            Assert.NotNull(Layer().Composition.FindObject("Box1"))
        Next
        Dim recent As String() = New GraphicsUI.GraphicsSettings().GetRecent()
        ' The recent list is most recent first and lower-cased, so the second file saved comes
        ' first.
        Assert.Equal(Path.Combine(m_Dir, "title.gtxml").ToLower(), recent(0))
        Assert.Equal(Path.Combine(m_Dir, "title.gtzip").ToLower(), recent(1))
        ' The application menu's right pane holds one item per recent file.
        Assert.Equal(2, DirectCast(Member("rAppMenu"), C1.Win.C1Ribbon.RibbonApplicationMenu).RightPaneItems.Count)
    End Sub

    <Fact>
    Public Sub UnderlineReachesEveryTextOfASelection()
        Dim ed As GraphicsEditor = Layer().Composition.Editor
        Dim texts As New List(Of IGraphicsFont)
        For Each n As String In New String() {"T1", "T2", "T3"}
            Dim t As New TextObject(Layer().Composition) With {.Name = n, .Text = n}
            t.Dimensions = New GraphicsVector(200, 100, 0)
            Layer().Composition.Add(t, False)
            ' SelectObject adds each text to one selection, so all three are selected.
            ed.SelectObject(t)
            texts.Add(t)
        Next
        ' Only the middle one is underlined, so the button shows up and pressing it underlines all.
        texts(1).Decorations(GraphicsTextDecorationLocation.Underline) = True
        ' Called directly so the ribbon refreshes from the selection before the button is pressed.
        DirectCast(Member("m_Objects"), UIObjectsManager).OnObjectsEdited()
        ' Setting Pressed in code runs the button's handler, which underlines all three texts.
        DirectCast(Member("cmdUnderline"), C1.Win.C1Ribbon.RibbonToggleButton).Pressed = True
        Assert.True(texts.All(Function(t) t.Decorations(GraphicsTextDecorationLocation.Underline)))
    End Sub

    <Fact>
    Public Sub ZoomShowsScrollBarsAndFitHidesThem()
        Dim zoom As C1.Win.C1Ribbon.RibbonTrackBar = Member("tbZoom")
        ' The trackbar is in percent: 200 gives PanZoom.Z of 2.0 and makes the horizontal scroll
        ' bar visible.
        zoom.Value = 200
        Assert.Equal(2.0F, Instance.PanZoom.Z)
        Assert.True(DirectCast(Member("ContentHScroll"), Control).Visible)
        ' PerformClick is found with the same flags and invoked with no arguments. Fit sets the
        ' zoom back to 100 here and hides the scroll bar.
        DirectCast(Member("cmdFitWindow"), C1.Win.C1Ribbon.RibbonButton).GetType().GetMethod("PerformClick", Flags).Invoke(Member("cmdFitWindow"), Nothing)
        Assert.Equal(100, zoom.Value)
        Assert.False(DirectCast(Member("ContentHScroll"), Control).Visible)
    End Sub

End Class
