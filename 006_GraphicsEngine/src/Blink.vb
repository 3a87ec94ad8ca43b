''' <summary>
''' Blinks the object when it is visible. 
''' </summary>
<GraphicsAnimationBuilderXML("Blink", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class BlinkContinuousTransition
    Inherits GraphicsAnimationBuilder


    ''' <summary>
    ''' Creates a new transition
    ''' </summary>
    ''' <param name="c">The composition the transition belongs to</param>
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
        Dim a As GraphicsAnimation
        Dim rate As Single
 
        a = CreateAnimation()
        a.Property = "Visible"
        ' Uses the same long stop position as the other continuous builders, so blinking runs as
        ' long as the object shows.
        a.StopPosition = 1000.0F
        rate = GetSpeed()
        a.Change = rate
        ' Each build gets its own converter because the converter keeps a running total.
        a.ChangeConverter = New BlinkChangeConverter
        t.Animations.Add(a)

    End Sub

 

End Class

''' <summary>
''' Adds each change to a running total. The object is visible while the fraction is under 0.5. At
''' 0.25 a step: true, false, false, true.
''' </summary>
Public Class BlinkChangeConverter
    Inherits GraphicsChangeConverter

    Private m_Value As Single = 0


    Public Overrides Function Convert(ByVal value As Object, _
                                       ByVal change As Object) As Object

        If TypeOf value Is Boolean AndAlso TypeOf change Is Single Then
            Dim newValue As Double

            m_Value += change

            newValue = m_Value
            newValue -= Math.Truncate(newValue)
            If newValue >= 0.5 Then
                Return False
            Else
                Return True
            End If
        End If

        ' Any pair other than Boolean and Single falls back to plain late-bound addition.
        Return value + change

    End Function

End Class
