''' <summary>
''' A rectangle/circle slides towards the offset direction
''' </summary>
Public MustInherit Class OffsetTransition
    Inherits DirectionBuilder

    ''' <summary>
    ''' Name of the brush property whose Offset is animated, such as "Fill" or "Stroke". It is fixed
    ''' by the subclass constructor.
    ''' </summary>
    Private m_BrushName As String

 
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)

        Dim prop As GraphicsProperty
        Dim anim As GraphicsAnimation
        Dim speed As Single
        Dim dir As GraphicsDirection
        Dim change As GraphicsVector2

        ' Look up the brush property
        prop = o.GetProperty(m_BrushName)
        ' Adds nothing when the object lacks the property or its brush is Nothing.
        If prop Is Nothing OrElse DirectCast(prop.Value, GraphicsBrush) Is Nothing Then Exit Sub

        ' Setup an offset 
        anim = CreateAnimation()

        ' Setup the property
        anim.Property = m_BrushName & ".Offset"

        ' Get the best change rate for the object 
        speed = GetSpeed()

        ' Setup animation movement
        dir = Me.Direction


        ' Change is applied per step, so the offset keeps growing while the object shows. Signs:
        ' TopLeft gives (+,+) and Right gives (-,0). Left, Center and any other value give
        ' (+speed,0).
        Select Case dir
            Case GraphicsDirection.TopLeft
                change = New GraphicsVector2(speed, speed)
            Case GraphicsDirection.TopRight
                change = New GraphicsVector2(-speed, speed)
            Case GraphicsDirection.BottomLeft
                change = New GraphicsVector2(speed, -speed)
            Case GraphicsDirection.BottomRight
                change = New GraphicsVector2(-speed, -speed)
            Case GraphicsDirection.Top
                change = New GraphicsVector2(0.0F, speed)
            Case GraphicsDirection.Bottom
                change = New GraphicsVector2(0.0F, -speed)
            Case GraphicsDirection.Right
                change = New GraphicsVector2(-speed, 0.0F)
            Case Else
                change = New GraphicsVector2(speed, 0.0F)
        End Select
        anim.Change = change

        ' Stay as long as it is visible
        anim.StartPosition = 0.0
        anim.StopPosition = 1000.0F

        t.Animations.Add(anim)
    End Sub

 
    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase, ByVal brushName As String)
        MyBase.New(c)

        m_BrushName = brushName

    End Sub

End Class
