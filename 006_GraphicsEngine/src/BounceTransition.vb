''' <summary>
''' A bounce effect
''' </summary>
<GraphicsAnimationBuilderXML("Bounce", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class BounceTransition
    Inherits FlyTransition

 
    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

  
    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        ' Adds a vertical drop on top of the fly animations from the base class.
        Dim a As GraphicsAnimation
        Dim [dim] As GraphicsVector
        Dim loc As GraphicsVector

        ' Boink!
        MyBase.BuildInternal(t, e, o)

        ' Build a Y-Axis animation
        a = CreateAnimation()
        [dim] = o.GetProperty("Dimensions").StaticValue
        loc = o.GetProperty("Location").StaticValue

        ' Setup the location changes
        a.Property = "Location.Y"
        ' Starts a third of the height off the rest position. Example: Y 300 with height 90 gives
        ' 270 to 300.
        a.From = loc.Y - ([dim].Y / 3)
        a.To = loc.Y
        ' In reverse it plays back to the offset and holds there. Forward, it holds the offset
        ' until it starts.
        If GetReverse(e) Then
            a.Interpolation = GraphicsInterpolation.BounceIn
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.Interpolation = GraphicsInterpolation.BounceOut
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)
    End Sub

End Class
