Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' Opens the view
''' </summary>
<GraphicsAnimationBuilderXML("Reveal", GraphicsAnimationBuilderType.Fixed, True)> _
Public Class RevealTransition
    Inherits DirectionBuilder

    ''' <summary>
    ''' Defines which axis the reveal comes from in the center
    ''' </summary>
    Public Const CENTER_AXIS_PROPERTY As String = "CenterAxis"

    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        ' Defaults to Both, so Center reveals from a single point unless X or Y is chosen.
        AddProperty(CENTER_AXIS_PROPERTY, GraphicsAxis.Both)
    End Sub

    ''' <summary>
    ''' When direction is used for indicated a reveal coming from the center,
    ''' this property indicates which axis is evaluated.
    ''' </summary>
    Public Property CenterAxis() As GraphicsAxis
        Get
            Return GetProperty(CENTER_AXIS_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsAxis)
            GetProperty(CENTER_AXIS_PROPERTY).Value = value
        End Set
    End Property
 
    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim a As GraphicsAnimation
        Dim rr As GraphicsRange

        ' Setup a range offset 
        a = CreateAnimation()

        ' Setup the property
        a.Property = "Crop.Range"

        ' Remember the default range
        rr = o.Crop.GetProperty("Range").StaticValue

        ' Setup the changes for a revel based on the indicated direction
        a.To = rr

        ' Setup initial range
        Select Case Me.Direction
            ' Each start range repeats its coordinates, forming a line or point that the crop
            ' grows out from.
            Case GraphicsDirection.Center
                ' Setup a range to reveal from the center
                ' Reveal from the center up
                Select Case CenterAxis
                    Case GraphicsAxis.X
                        a.From = New GraphicsRange(0.5, 0.0, 0.5, 1.0)
                    Case GraphicsAxis.Y
                        a.From = New GraphicsRange(0.0, 0.5, 1.0, 0.5)
                    Case Else
                        a.From = New GraphicsRange(0.5, 0.5, 0.5, 0.5)
                End Select

                ' Animate the feather along with the reveal
                Dim f As GraphicsProperty = o.Crop.GetProperty("Feather")
                Dim featherAnim As GraphicsAnimation = CreateAnimation()
                featherAnim.Property = "Crop.Feather"
                featherAnim.To = f.StaticValue
                featherAnim.From = New GraphicsRange(0, 0, 0, 0)

                If GetReverse(e) Then
                    featherAnim.PostAction = GraphicsAnimationAction.Hold
                    featherAnim.Reverse()
                Else
                    featherAnim.PreAction = GraphicsAnimationAction.Hold
                End If
                t.Animations.Add(featherAnim)

            Case GraphicsDirection.TopRight
                a.From = New GraphicsRange(1.0, 0.0, 1.0, 0.0)
            Case GraphicsDirection.BottomRight
                a.From = New GraphicsRange(1.0, 1.0, 1.0, 1.0)
            Case GraphicsDirection.BottomLeft
                a.From = New GraphicsRange(0.0, 1.0, 0.0, 1.0)
            Case GraphicsDirection.TopLeft
                a.From = New GraphicsRange(0.0, 0.0, 0.0, 0.0)
            Case GraphicsDirection.Bottom
                a.From = New GraphicsRange(0.0, 1.0, 1.0, 1.0)
            Case GraphicsDirection.Top
                a.From = New GraphicsRange(0.0, 0.0, 1.0, 0.0)
            Case GraphicsDirection.Right
                a.From = New GraphicsRange(1.0, 0.0, 1.0, 1.0)
            ' Covers Left and any direction not listed above.
            Case Else
                a.From = New GraphicsRange(0.0, 0.0, 0.0, 1.0)
        End Select

        ' Stay at that range in the given direction thoughout the animation
        If GetReverse(e) Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If

        t.Animations.Add(a)
    End Sub

End Class
