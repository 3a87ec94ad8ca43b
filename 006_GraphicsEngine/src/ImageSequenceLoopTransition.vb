Imports System.Runtime.InteropServices
Imports System.Reflection

''' <summary>
''' Loops through a given image continuously
''' </summary>
<GraphicsAnimationBuilderXML("ImageSequenceLoop", GraphicsAnimationBuilderType.Continuous, True)> _
Public Class ImageSequenceLoopTransition
    Inherits GraphicsAnimationBuilder


    Private m_Animation As GraphicsAnimation = Nothing
    ''' <summary>
    ''' Declared WithEvents so a new source recomputes Change for its frame count.
    ''' </summary>
    Private WithEvents m_Source As GraphicsBitmapSource = Nothing

    Private Sub m_Source_SourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Source.SourceChanged

        ' Reconfigure the animation
        ConfigureAnimation()
    End Sub

    ''' <summary>
    ''' Change is speed divided by frames. Example: 20 frames at speed 1 gives 0.05 a step, so one
    ''' cycle takes 20 steps. With zero speed or zero frames Change is left as it was.
    ''' </summary>
    Private Sub ConfigureAnimation()
        Dim frames As Single
        Dim speed As Single

        ' Exists? 
        If Not m_Animation Is Nothing And Not m_Source Is Nothing Then

            ' Get the animation speed
            speed = Me.Speed

            ' Valid speed?
            If speed > 0 Then

                ' Get the frames in the source
                frames = m_Source.FrameCount

                ' Calculate the change amount that would be introduced
                ' to properly cycle frame by frame
                If frames > 0 Then m_Animation.Change = 1 / frames * speed

            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the animation
    ''' </summary>
    ''' <param name="t">The GraphicsTimeline to append to</param>
    ''' <param name="o">The GraphicsObject to create the animation for</param>
    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, _
                                          ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim sa As GraphicsAnimation
        Dim prop As GraphicsProperty


        ' If not an image object, than cant go on
        If Not o Is Nothing AndAlso TypeOf o Is ImageObject Then

            ' Get the source - if not then cant go on
            m_Source = CType(DirectCast(o, ImageObject).Bitmap, GraphicsBitmapSource)
            If Not m_Source Is Nothing Then

                sa = CreateAnimation()

                ' Get the position of the bitmap property
                ' Position, if stopped, will indicate the current frame #
                prop = m_Source.GetProperty("Position")
                sa.Property = "Bitmap." & prop.Name

                ' Keep the animation active
                sa.StartPosition = 0
                sa.StopPosition = 1000.0F

                ' Compute how much each increment increases to
                ' 100% completion on each animation
                m_Animation = sa
                ConfigureAnimation()

                ' Add the animation            
                t.Animations.Add(sa)
            End If
        End If

    End Sub

    Protected Overrides Sub DisposeInternal()
        ' Assigning Nothing to a WithEvents field also detaches its SourceChanged handler.
        m_Source = Nothing
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Creates a new builder
    ''' </summary>
    ''' <param name="c">The composition the builder belongs to</param>
    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub


End Class
