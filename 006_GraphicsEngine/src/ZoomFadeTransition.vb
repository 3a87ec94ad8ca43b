''' <summary>
''' ZoomFade into an object
''' </summary>
<GraphicsAnimationBuilderXML("ZoomFade", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class ZoomFadeTransition
    Inherits GraphicsAnimationBuilder

 
    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim lc As GraphicsProperty
        Dim [dim] As GraphicsVector
        Dim a As GraphicsAnimation
        Dim loc As GraphicsVector

        a = CreateAnimation()

        ' Get the original value of Location
        lc = o.GetProperty("Location")

        ' Get the dimensions
        [dim] = o.GetProperty("Dimensions").StaticValue
        a.Property = "Location"

        loc = lc.StaticValue
        ' Starts pushed back in Z by the larger of width and height. Example: 400x300 at (10,20,0)
        ' starts from (10,20,-400). The current Z is ignored.
        a.From = New GraphicsVector(loc.X, loc.Y, -Math.Max([dim].X, [dim].Y))
        a.To = loc
        If GetReverse(e) Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)

        ' Setup animation for opacity
        lc = o.GetProperty("Opacity")
        a = CreateAnimation()
        a.Property = "Opacity"
        a.From = 0.0F
        a.To = lc.StaticValue
        If GetReverse(e) Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)
    End Sub

    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

    End Sub


End Class
