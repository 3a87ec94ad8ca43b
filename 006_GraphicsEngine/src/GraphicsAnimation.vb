''' <summary>
''' Drives one property of one target object over a timeline. Render turns a timeline position into
''' 0–1 progress using StartPosition, StopPosition and Loop, and Animate eases that progress and
''' writes the result into the target property, passing this animation as the change source. The
''' value is interpolated from From to To by the animator registered for the property's type, or,
''' when Change is set, built by adding Change (or a ChangeConverter result) to the current value.
''' Begin re-arms completion, and Finish clears the active flag and raises ActiveChanged for
''' IChangeSource listeners.
''' </summary>
<GraphicsXMLAttribute("Animation", True)>
Public Class GraphicsAnimation
    Inherits GraphicsPropertyReference
    Implements ICloneable
    Implements IChangeSource

    Private m_Active As Boolean = False
    ''' <summary>
    ''' Set when Animate receives exactly 1, so a later render past StopPosition does not reactivate
    ''' an animation that has already finished; only Begin clears it.
    ''' </summary>
    Private m_RenderCompleted As Boolean = False
    Public Const STARTPOSITION_PROPERTY As String = "StartPosition"
    Public Const STOPPOSITION_PROPERTY As String = "StopPosition"
    Public Const LOOP_PROPERTY As String = "Loop"
    Public Const FROM_PROPERTY As String = "From"
    Public Const TO_PROPERTY As String = "To"
    Public Const INTERPOLATION_PROPERTY As String = "Interpolation"
    Public Const PREACTION_PROPERTY As String = "PreAction"
    Public Const POSTACTION_PROPERTY As String = "PostAction"
    Public Const CHANGE_PROPERTY As String = "Change"
    Public Const CHANGE_MAXIMUM_PROPERTY As String = "ChangeMaximum"
    ''' <summary>
    ''' A StopPosition exactly equal to this value makes Render skip windowing and pass the raw
    ''' timeline position straight to Animate.
    ''' </summary>
    Public Const INFINITE_DURATION As Single = 1000
    ''' <summary>
    ''' Cached copy of the Interpolation property, refreshed in OnPropertyChanged, so Animate avoids
    ''' a property lookup each frame.
    ''' </summary>
    Private m_Interpolation As GraphicsInterpolation = GraphicsInterpolation.Linear

    Private m_ChangeConverter As GraphicsChangeConverter

    Public Property ChangeConverter() As GraphicsChangeConverter
        Get
            Return m_ChangeConverter
        End Get
        Set(ByVal value As GraphicsChangeConverter)
            m_ChangeConverter = value
        End Set
    End Property

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(STARTPOSITION_PROPERTY, CType(0, Single))
        AddProperty(STOPPOSITION_PROPERTY, CType(0, Single))
        AddProperty(LOOP_PROPERTY, 0)
        AddProperty(FROM_PROPERTY, GetType(Object))
        AddProperty(TO_PROPERTY, GetType(Object))
        AddProperty(INTERPOLATION_PROPERTY, GraphicsInterpolation.Linear)
        AddProperty(PREACTION_PROPERTY, GraphicsAnimationAction.None)
        AddProperty(POSTACTION_PROPERTY, GraphicsAnimationAction.None)
        AddProperty(CHANGE_PROPERTY, GetType(Object))
    End Sub
    ''' <summary>
    ''' Lets the next render at or past StopPosition activate the animation and drive it to its end
    ''' state once more.
    ''' </summary>
    Public Sub Begin()
        m_RenderCompleted = False
    End Sub

    Public Property PreAction() As GraphicsAnimationAction
        Get
            Return GetProperty(PREACTION_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsAnimationAction)
            GetProperty(PREACTION_PROPERTY).Value = value
        End Set
    End Property
    Public Property PostAction() As GraphicsAnimationAction
        Get
            Return GetProperty(POSTACTION_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsAnimationAction)
            GetProperty(POSTACTION_PROPERTY).Value = value
        End Set
    End Property
    Public Sub Reverse()
        Dim s As Object = From
        Dim e As Object = [To]
        From = e
        [To] = s
    End Sub
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)

        If e.Property.Name = INTERPOLATION_PROPERTY Then
            m_Interpolation = e.Property.Value
        End If
        MyBase.OnPropertyChanged(e)
    End Sub
    Public ReadOnly Property DisplayName() As String
        Get
            If Not m_Object Is Nothing AndAlso Not m_Property Is Nothing Then
                Return m_Object.Name & "." & m_Property.Name
            End If
            Return "Animation"
        End Get
    End Property

    Public Property Interpolation() As GraphicsInterpolation
        Get
            Return GetProperty(INTERPOLATION_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsInterpolation)
            GetProperty(INTERPOLATION_PROPERTY).Value = value
        End Set
    End Property
    Public Property [Loop]() As Integer
        Get
            Return GetProperty(LOOP_PROPERTY).Value
        End Get
        Set(ByVal value As Integer)
            GetProperty(LOOP_PROPERTY).Value = value
        End Set
    End Property
    Public Property StartPosition() As Single
        Get
            Return GetProperty(STARTPOSITION_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(STARTPOSITION_PROPERTY).Value = value
        End Set
    End Property
    Public Property StopPosition() As Single
        Get
            Return GetProperty(STOPPOSITION_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(STOPPOSITION_PROPERTY).Value = value
        End Set
    End Property


    Public Property From() As Object
        Get
            Return GetProperty(FROM_PROPERTY).Value
        End Get
        Set(ByVal value As Object)
            GetProperty(FROM_PROPERTY).Value = value
        End Set
    End Property

    Public Property Change() As Object
        Get
            Return GetProperty(CHANGE_PROPERTY).Value
        End Get
        Set(ByVal value As Object)
            GetProperty(CHANGE_PROPERTY).Value = value
        End Set
    End Property
    Public Property [To]() As Object
        Get
            Return GetProperty(TO_PROPERTY).Value
        End Get
        Set(ByVal value As Object)
            GetProperty(TO_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' position is normalized progress; completion is recorded from the raw value before easing
    ''' reshapes it.
    ''' </summary>
    Protected Sub Animate(ByVal position As Single)
        If position = 1 Then
            m_RenderCompleted = True
        End If
        position = GraphicsAnimationHelper.Interpolate(m_Interpolation, position)
        Dim v As Object = Nothing
        Dim p As GraphicsProperty = m_Property
        If Not p Is Nothing Then
            ' A non-null Change selects additive mode, which ignores position, From and To and
            ' adds Change on every call, so repeated renders accumulate.
            Dim ch As Object = Change
            If Not ch Is Nothing Then


                v = p.Value
                If Not v Is Nothing Then
                    If Not m_ChangeConverter Is Nothing Then

                        m_Property.SetValue( _
                           m_ChangeConverter.Convert(v, ch), _
                           Me, False)
                        Return
                    End If
                    m_Property.SetValue(v + ch, Me, False)
                End If
            Else
                ' Types without a registered animator, or a Nothing result, leave the property
                ' unchanged.
                Dim a As GraphicsAnimatorAttribute = GraphicsAnimatorAttribute.GetAnimator(p.Type)
                If Not a Is Nothing Then
                    v = a.Animate(position, From, [To])
                    If Not v Is Nothing Then
                        m_Property.SetValue(v, Me, False)
                    End If
                End If

            End If
        End If
    End Sub

    Public ReadOnly Property Duration() As Single
        Get
            Return StopPosition - StartPosition
        End Get
    End Property

    Public Sub Render(ByVal t As GraphicsTimeline, ByVal position As Single)

        If StopPosition = INFINITE_DURATION Then
            m_Active = True
            Animate(position)
            Return
        End If
        Dim loops As Integer = [Loop]
        If loops > 0 Then
            ' Wraps by the timeline duration and stops after loops + 1 passes: loops 2 and
            ' duration 4 turn position 10 into 2 and 12 into 0, and skip 13 because 13 / 4 = 3.25
            ' > 3.
            Dim l As Single = t.GetDurationByProperty([Property])
            If position / l > (loops + 1) Then
                Return
            End If
            position = position Mod l
        End If
        Dim [stop] As Single = Me.StopPosition
        If position >= StartPosition AndAlso position < [stop] Then
            m_Active = True
            ' For example start 2, stop 6, position 3 gives (3 - 2) / 4 = 0.25. The window test
            ' excludes an empty window, so Duration is nonzero here.
            Dim p As Single = position - StartPosition
            p /= Duration
            If p < 0 Then
                p = 0
            End If
            If p > 1 Then
                p = 1
            End If
            Animate(p)
            Return
        End If
        If position >= [stop] Then
            ' Reactivation past the stop happens only until Animate(1) has run, so a finished
            ' animation stays idle until Begin.
            If Not Me.m_RenderCompleted Then
                m_Active = True
            End If
            ' Landing exactly on the stop applies the end value but stays active, leaving Finish
            ' to a later position.
            If position = [stop] Then
                Animate(1)
                Return
            End If
            ' Hold keeps the animation active and re-applies the end value on every render; any
            ' other post-action finishes it.
            If m_Active Then
                Animate(1)
                If PostAction <> GraphicsAnimationAction.Hold Then
                    Finish()
                End If
            End If
        Else

            If position < StartPosition Then
                ' Before the window the property is untouched unless the pre-action is Hold, which
                ' pins it to the start value.
                If PreAction = GraphicsAnimationAction.Hold Then
                    Animate(0)
                End If
            End If

        End If

    End Sub

    Public Sub Finish()
        m_Active = False
        OnAnimationStopped()

    End Sub
    ''' <summary>
    ''' Only target, endpoints, timing and Loop are copied; the clone starts with default
    ''' interpolation, actions and Change, and no converter.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim a As New GraphicsAnimation(m_Composition)
        a.Object = Me.Object
        a.Property = Me.Property
        a.From = From
        a.To = [To]
        a.StartPosition = Me.StartPosition
        a.StopPosition = Me.StopPosition
        a.Loop = Me.Loop

        Return a
    End Function

    Private Event ActiveChanged(ByVal sender As Object, ByVal e As EventArgs) Implements IChangeSource.ActiveChanged

    Protected Sub OnAnimationStopped()
        RaiseEvent ActiveChanged(Me, EventArgs.Empty)
    End Sub

    Friend Function IsActive() As Boolean
        Return m_Active
    End Function

    Private Function IChangeSource_IsActive() As Boolean Implements IChangeSource.IsActive
        Return Me.IsActive()
    End Function
End Class
