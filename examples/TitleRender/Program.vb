''' <summary>
''' Does the host program's part for the title engine with the GDI renderer: opens a title (or
''' makes one), sets data fields, plays the TransitionIn storyboard and writes PNG snapshots.
''' Usage: TitleRender outdir [title.gtzip|title.gtxml] [Field=Value ...]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("Usage: TitleRender outdir [title.gtzip|title.gtxml] [Field=Value ...]")
            Return 1
        End If
        Dim outDir As String = args(0)
        IO.Directory.CreateDirectory(outDir)
        Dim title As String = Nothing
        Dim fields As New List(Of String())
        For Each a As String In args.Skip(1)
            If a.Contains("=") Then
                fields.Add(a.Split(New Char() {"="c}, 2))
            Else
                title = a
            End If
        Next

        Using f As New D2DEngine.GDIFactory(New GraphicsRational(25, 1))
            Dim i As GraphicsInstance
            If title Is Nothing Then
                i = f.CreateInstance(New GraphicsDocument(1280, 720))
                MakeTitle(i.Composition)
            Else
                i = f.OpenInstance(title)
            End If
            Using i
                Dim d As IGraphicsData = i.Composition.GetData()
                Dim names() As String = d.GetNames()
                Console.WriteLine("Fields: " & String.Join(", ", names))
                For Each kv As String() In fields
                    If Array.IndexOf(names, kv(0)) < 0 Then
                        Console.Error.WriteLine("No field " & kv(0) & "; the fields are: " & String.Join(", ", names))
                        Return 1
                    End If
                Next
                d.BeginUpdate()
                For Each kv As String() In fields
                    d.GetItem(kv(0)).Value = kv(1)
                Next
                d.EndUpdate()
                ' The render thread applies the values from its task queue: the batch on its next
                ' pass, each object's items on the pass after. Two tasks queued in turn behind them
                ' wait for both, so the snapshot and the frames show the new values.
                For k As Integer = 1 To 2
                    Using w As New GraphicsDelegateTask(Sub()
                                                        End Sub)
                        i.Composition.AddTask(w)
                        w.WaitForComplete(Threading.Timeout.Infinite)
                    End Using
                Next

                Dim still As String = IO.Path.Combine(outDir, "snapshot.png")
                i.SaveSnapshot(still)
                Console.WriteLine(still)

                Using m As New GraphicsMemoryDestination(f.Device)
                    i.AddDestination(m)
                    Dim t As GraphicsTimeline = i.Composition.BeginStoryboard(GraphicsEventType.TransitionIn)
                    ' Frames arrive only while something changes, so reading stops when the
                    ' storyboard has finished and no frame is waiting. One PNG every 5 frames.
                    Dim n As Integer = 0
                    While n < 250 AndAlso (Not t.StoppedOrHolding OrElse m.ReadyCount > 0)
                        Dim data As GraphicsData = m.Lock()
                        Try
                            If n Mod 5 = 0 Then
                                Dim png As String = IO.Path.Combine(outDir, String.Format("frame{0:000}.png", n))
                                Using b As Drawing.Bitmap = D2DEngine.GDIHelper.ToBitmap(data)
                                    b.Save(png, Drawing.Imaging.ImageFormat.Png)
                                End Using
                                Console.WriteLine(png)
                            End If
                        Finally
                            m.Unlock()
                        End Try
                        n += 1
                    End While
                    i.RemoveDestination(m)
                End Using
            End Using
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' A lower third: a dark bar with the text Title1 (field Title1.Text) on it, both fading in
    ''' over one second.
    ''' </summary>
    Private Sub MakeTitle(ByVal c As GraphicsComposition)
        Dim layer As LayerObject = DirectCast(c.Objects(0), LayerObject)

        Dim bar As New RectangleObject(layer.Composition)
        bar.Name = "Bar1"
        bar.Fill.Type = GraphicsBrushType.Color
        bar.Fill.Color = ColorF.FromARGB(1, 0.1F, 0.2F, 0.6F)
        bar.Location = New GraphicsVector(80, 520, 0)
        bar.Dimensions = New GraphicsVector(1120, 120, 0)
        layer.Composition.Add(bar, True)

        Dim text As New TextObject(layer.Composition)
        text.Name = "Title1"
        text.Text = "Title"
        text.FontFamily = "DejaVu Sans"
        text.FontSize = 64
        text.Fill.Type = GraphicsBrushType.Color
        text.Fill.Color = ColorF.White
        text.Location = New GraphicsVector(110, 540, 0)
        text.Dimensions = New GraphicsVector(1060, 90, 0)
        layer.Composition.Add(text, True)

        Dim st As GraphicsStoryboard = c.GetStoryboard(GraphicsEventType.TransitionIn)
        For Each name As String In New String() {"Bar1", "Title1"}
            Dim fade As GraphicsAnimationBuilder = st.Create("Fade")
            fade.Object = name
            st.Animations.Add(fade)
        Next
    End Sub

End Module
