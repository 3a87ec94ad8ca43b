''' <summary>
''' Provides prefabricated animations to simulate
''' a fade transition
''' </summary>
<GraphicsAnimationBuilderXML("Fade", _
     GraphicsAnimationBuilderType.Fixed, True)> _
Public Class FadeTransition
    Inherits GraphicsAnimationBuilder

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal( _
        ByVal t As GraphicsTimeline, _
        ByVal e As GraphicsEventType, _
        ByVal o As GraphicsObject)

        'Create a new animation object and 
        'populate with base properties
        Dim a As GraphicsAnimation = CreateAnimation()
        ' The object must have an "Opacity" property. The fade runs from 0 up to its static value.
        Dim p As GraphicsProperty = o.GetProperty("Opacity")
        a.Property = p.Name
        a.From = 0
        a.To = p.StaticValue
        ' Out transitions play the same animation reversed with PostAction Hold; in transitions
        ' use PreAction Hold.
        If GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        'Add the animation
        t.Animations.Add(a)

    End Sub

End Class
