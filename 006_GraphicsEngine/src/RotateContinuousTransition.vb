''' <summary>
''' Rotates an object continuously based on direction
''' </summary>
<GraphicsAnimationBuilderXML("RotateContinuous", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class RotateContinuousTransition
    Inherits DirectionBuilder


    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim xa As GraphicsAnimation
        Dim ya As GraphicsAnimation
        Dim za As GraphicsAnimation
        Dim rate As Single

        ' Setup the rotations
        xa = CreateAnimation()
        xa.Property = "Transform.Rotate.X"
        xa.StopPosition = 1000.0F
        ya = CreateAnimation()
        ya.Property = "Transform.Rotate.Y"
        ya.StopPosition = 1000.0F
        za = CreateAnimation()
        za.Property = "Transform.Rotate.Z"
        za.StopPosition = 1000.0F

        ' Build the changes for the direction
        rate = GetSpeed() * GraphicsHelper.DegreesToRadians(360.0F)

        ' Setup continous rotation for the direction indicated
        Select Case Me.Direction
            ' Center spins in-plane about Z. Diagonals combine Y and X, vertical directions use Y,
            ' and horizontal ones use X.
            Case GraphicsDirection.Center
                za.Change -= rate
                t.Animations.Add(za)
            Case GraphicsDirection.TopLeft
                ya.Change = -rate
                t.Animations.Add(ya)
                xa.Change = -rate
                t.Animations.Add(xa)
            Case GraphicsDirection.TopRight
                ya.Change = -rate
                t.Animations.Add(ya)
                xa.Change = rate
                t.Animations.Add(xa)
            Case GraphicsDirection.BottomLeft
                ya.Change = rate
                t.Animations.Add(ya)
                xa.Change = -rate
                t.Animations.Add(xa)
            Case GraphicsDirection.BottomRight
                ya.Change = rate
                t.Animations.Add(ya)
                xa.Change = rate
                t.Animations.Add(xa)
            Case GraphicsDirection.Bottom
                ya.Change = rate
                t.Animations.Add(ya)
            Case GraphicsDirection.Top
                ya.Change = -rate
                t.Animations.Add(ya)
            Case GraphicsDirection.Right
                xa.Change = rate
                t.Animations.Add(xa)
            ' Covers Left and any direction not listed, rotating about X the other way from Right.
            Case Else
                xa.Change = -rate
                t.Animations.Add(xa)
        End Select

    End Sub
    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

End Class
