''' <summary>
''' Animations required to simulate an expanding / collapsing 
''' animation transition
''' </summary>
<GraphicsAnimationBuilderXML( _
    "Expand", _
    GraphicsAnimationBuilderType.Fixed, True)> _
Public Class ExpandTransition
    Inherits DirectionBuilder

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    ''' <summary>
    ''' Adds two animations to the timeline: one that grows Dimensions from a zero width or height
    ''' up to the static size, and one that shifts Location by an offset worked out from that size
    ''' and the render anchor.
    ''' </summary>
    Protected Overrides Sub BuildInternal( _
        ByVal t As GraphicsTimeline, _
        ByVal e As GraphicsEventType, _
        ByVal o As GraphicsObject)

        'Create a new animation object 
        'and populate with base properties
        Dim a As GraphicsAnimation

        'Animate dimensions
        a = CreateAnimation()
        ' Works from StaticValue, so the target is the property's static size, even while a change
        ' source is driving its current value.
        Dim d As GraphicsProperty = o.GetProperty("Dimensions")
        Dim d1 As GraphicsVector = d.StaticValue
        Dim dFrom As GraphicsVector = New GraphicsVector
        a.Property = d.Name

        'Set start and ending values
        Select Case Direction
            ' Top or Bottom starts from zero height, and Left or Right starts from zero width; any
            ' other direction keeps the newly constructed vector as the start.
            Case GraphicsDirection.Top, GraphicsDirection.Bottom
                dFrom = d1
                dFrom.Y = 0
            Case GraphicsDirection.Left, GraphicsDirection.Right
                dFrom = d1
                dFrom.X = 0
        End Select
        a.From = dFrom
        a.To = d1

        'Trim this animation in the required direction for in or out transitions
        If GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        'Add animation
        t.Animations.Add(a)

        'Now animate location
        Dim l As GraphicsProperty = o.GetProperty("Location")
        Dim l1 As GraphicsVector = l.StaticValue
        Dim lTo As GraphicsVector = l1
        dFrom = lTo
        ' These four checks turn the size into an offset relative to the anchor: right anchors
        ' negate X, bottom anchors negate Y, middle rows halve Y and center columns halve X. For
        ' example, size 100 by 40 with a BottomCenter anchor gives an offset of 50 by -40.
        Select Case o.RenderAnchor
            Case GraphicsAnchor.TopRight, GraphicsAnchor.MiddleRight, GraphicsAnchor.BottomRight
                d1.X = -d1.X
        End Select
        Select Case o.RenderAnchor
            Case GraphicsAnchor.BottomLeft, GraphicsAnchor.BottomCenter, GraphicsAnchor.BottomRight
                d1.Y = -d1.Y
        End Select
        Select Case o.RenderAnchor
            Case GraphicsAnchor.MiddleLeft, GraphicsAnchor.MiddleCenter, GraphicsAnchor.MiddleRight
                d1.Y /= 2
        End Select
        Select Case o.RenderAnchor
            Case GraphicsAnchor.TopCenter, GraphicsAnchor.MiddleCenter, GraphicsAnchor.BottomCenter
                d1.X /= 2
        End Select
        a = CreateAnimation()
        a.Property = l.Name
        ' Only these directions move the start location; Top, Left, TopLeft and any others leave
        ' it at the static location. Center halves the offset again, so the 50 by -40 example
        ' starts 25 and -20 away.
        Select Case Direction
            Case GraphicsDirection.Bottom, GraphicsDirection.BottomLeft
                dFrom.Y = lTo.Y + d1.Y
            Case GraphicsDirection.TopRight, GraphicsDirection.Right
                dFrom.X = lTo.X + d1.X
            Case GraphicsDirection.BottomRight
                dFrom.X = lTo.X + d1.X
                dFrom.Y = lTo.Y + d1.Y
            Case GraphicsDirection.Center
                dFrom.X = lTo.X + d1.X / 2
                dFrom.Y = lTo.Y + d1.Y / 2
        End Select
        a.From = dFrom
        a.To = lTo
        ' Uses the same ordering rule as the size animation, so both animations run and hold in
        ' step.
        If GetReverse(e) = True Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        'Add animation
        t.Animations.Add(a)

    End Sub

End Class
