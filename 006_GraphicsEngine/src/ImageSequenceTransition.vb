''' <summary>
''' Loops through the given image
''' </summary>
<GraphicsAnimationBuilderXML("ImageSequence", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class ImageSequenceTransition
    Inherits GraphicsAnimationBuilder

 
    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim bmp As GraphicsBitmapSource
        Dim sa As GraphicsAnimation
        Dim prop As GraphicsProperty

        ' If not an image object, than cant go on
        If Not o Is Nothing AndAlso TypeOf o Is ImageObject Then

            ' Get the source - if not then cant go on
            bmp = DirectCast(DirectCast(o, ImageObject).Bitmap, GraphicsBitmapSource)
            If Not bmp Is Nothing Then

                sa = CreateAnimation()

                ' Get the position of the bitmap property
                ' Position, if stopped, will indicate the current frame #
                prop = bmp.GetProperty("Position")
                ' The path uses the name the bitmap reports, so it follows that property's real
                ' name.
                sa.Property = "Bitmap." & prop.Name

                ' Looping from start to end
                sa.From = 0
                sa.To = 1

                ' Hold at the start and dont rewind at the end
                sa.PreAction = GraphicsAnimationAction.Hold
                sa.PostAction = GraphicsAnimationAction.Hold

                ' Take into account reversal
                If GetReverse(e) Then sa.Reverse()

                ' Add the animation            
                t.Animations.Add(sa)
            End If
        End If
    End Sub

 
    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub


End Class
