''' <summary>
''' Strokes the outline of the object.
''' </summary>
<GraphicsAnimationBuilderXML("StrokeOffset", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class StrokeOffsetTransition
    Inherits OffsetTransition

    ''' <summary>
    ''' Creates a new transition
    ''' </summary>
    ''' <param name="c">The composition the transition belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        ' Animates the Offset of the object's "Stroke" brush. Objects without one get no
        ' animation.
        MyBase.New(c, "Stroke")
    End Sub

End Class
