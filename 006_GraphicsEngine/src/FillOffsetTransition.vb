''' <summary>
''' FillOffsets the fill of the object.
''' </summary>
<GraphicsAnimationBuilderXML("FillOffset", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class FillOffsetTransition
    Inherits OffsetTransition

    ''' <summary>
    ''' Creates a new transition
    ''' </summary>
    ''' <param name="c">The composition the transition belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        ' Animates the Offset of the object's "Fill" brush. Objects without one get no animation.
        MyBase.New(c, "Fill")
    End Sub

End Class
