' Plays a list of animations against time driven by a GraphicsClock. On each FrameTick from the
' clock, the handler takes the object's lock and calls Tick. Tick renders every animation at the
' current time, decides whether the timeline keeps running, holds or stops, and then advances the
' time by one frame interval. Begin resets time to zero and starts every animation, and Finish
' ends them and resets time. A state change into Stopped or Holding sets a flag that
' CheckEventPending reports once. The animation list lives in the property store under
' ANIMATIONS_PROPERTY and is mirrored in a private field that the search methods read.
Imports System.Reflection

<GraphicsXMLAttribute("Timeline", True)> _
Public Class GraphicsTimeline
    Inherits GraphicsProperties

    Friend m_ID As Guid = Guid.NewGuid()
    ''' <summary>
    ''' Cached copy of the Animations property value. OnPropertyChanged replaces it when that
    ''' property changes.
    ''' </summary>
    Private m_Animations As New GraphicsPropertiesList
    ''' <summary>
    ''' Current playback time in seconds. Tick advances it by m_Interval after each rendered frame,
    ''' and Begin and Finish reset it to zero.
    ''' </summary>
    Private m_ClockTime As Single
    ''' <summary>
    ''' Seconds per frame. The default is 1/60, but the constructor replaces it with Denominator /
    ''' Numerator of the clock's rate; for example, a rate of 30/1 gives about 0.0333.
    ''' </summary>
    Private m_Interval As Single = 0.016666668!

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' When the Animations property is replaced, re-read it so the cached field points at the
        ' new list.
        If e.Property.Name = ANIMATIONS_PROPERTY Then
            m_Animations = Animations
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

    Public Const ANIMATIONS_PROPERTY As String = "Animations"

    Public Event PositionChanged(ByVal sender As Object, ByVal e As EventArgs)

    Private WithEvents m_Clock As GraphicsClock
    Private m_State As GraphicsTimelineState = GraphicsTimelineState.None
    Private m_ClockRestart As Boolean
    Private m_EventType As GraphicsEventType = GraphicsEventType.None
    Private m_Timestamp As Long = 0
    Private m_EventPending As Boolean = False
    ''' <summary>
    ''' The list from the field initializer is registered before the clock is stored. Assigning the
    ''' WithEvents field hooks FrameTick and RunningChanged to this timeline's handlers.
    ''' </summary>
    Public Sub New(ByVal c As GraphicsClock, ByVal e As GraphicsEventType)
        Me.m_Interval = c.FPS.Denominator / c.FPS.Numerator
        Me.AddProperty(ANIMATIONS_PROPERTY, Me.m_Animations)
        Me.m_Clock = c
        Me.m_EventType = e
    End Sub
    Public ReadOnly Property EventType As GraphicsEventType
        Get
            Return Me.m_EventType
        End Get
    End Property
    ''' <summary>
    ''' When true, a RunningChanged from the clock that leaves it running restarts the timeline from
    ''' zero.
    ''' </summary>
    Public Property RestartOnClock As Boolean
        Get
            Return Me.m_ClockRestart
        End Get
        Set(value As Boolean)
            Me.m_ClockRestart = value
        End Set
    End Property
    Public ReadOnly Property State As GraphicsTimelineState
        Get
            Return Me.m_State
        End Get
    End Property
    Public ReadOnly Property StoppedOrHolding As Boolean
        Get
            If Me.m_State = GraphicsTimelineState.Holding Or Me.m_State = GraphicsTimelineState.Stopped Then Return True
            Return False
        End Get
    End Property
    ''' <summary>
    ''' Only a real change calls OnStateChanged, so setting the same state twice does not set the
    ''' pending flag again.
    ''' </summary>
    Protected Sub SetState(ByVal s As GraphicsTimelineState)
        If Me.m_State <> s Then
            Me.m_State = s
            Me.OnStateChanged()
        End If
    End Sub
    Protected Sub OnPositionChanged()
        RaiseEvent PositionChanged(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnStateChanged()
        ' Entering Stopped or Holding sets a one-shot flag. Entering Running leaves an unread flag
        ' in place.
        If Me.StoppedOrHolding Then Me.m_EventPending = True
    End Sub
    ''' <summary>
    ''' Reading clears the flag, so two calls after a stop return True and then False.
    ''' </summary>
    Public Function CheckEventPending() As Boolean
        If Me.m_EventPending Then
            Me.m_EventPending = False
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches only this exact property instance, by reference, whose span includes pos at both
    ''' ends. For example, spans 0–2 and 2–5 both match pos 2.
    ''' </summary>
    Public Function Find(ByVal prop As GraphicsProperty, ByVal pos As Single) As GraphicsAnimation()
        Dim list As New List(Of GraphicsAnimation)
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If Object.ReferenceEquals(anim.CurrentProperty, prop) AndAlso anim.StartPosition <= pos And anim.StopPosition >= pos Then
                list.Add(anim)
            End If
        Next
        Return list.ToArray
    End Function
    ''' <summary>
    ''' Keeps the animation of this property with the smallest start strictly after pos. On a tie
    ''' the earlier one in the list wins, because only a strictly smaller start replaces it. Returns
    ''' Nothing if none match.
    ''' </summary>
    Public Function GetNext(ByVal prop As GraphicsProperty, ByVal pos As Single) As GraphicsAnimation
        Dim anim As GraphicsAnimation = Nothing
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If Object.ReferenceEquals(anim2.CurrentProperty, prop) AndAlso anim2.StartPosition > pos Then
                If anim Is Nothing Then
                    anim = anim2
                Else
                    If anim2.StartPosition < anim.StartPosition Then anim = anim2
                End If
            End If
        Next
        Return anim
    End Function
    ''' <summary>
    ''' Mirror of GetNext: among animations of this property that stop strictly before pos, keeps
    ''' the latest stop, with the earlier one in the list winning a tie.
    ''' </summary>
    Public Function GetPrevious(ByVal prop As GraphicsProperty, ByVal pos As Single) As GraphicsAnimation
        Dim anim As GraphicsAnimation = Nothing
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If Object.ReferenceEquals(anim2.CurrentProperty, prop) AndAlso anim2.StopPosition < pos Then
                If anim Is Nothing Then
                    anim = anim2
                Else
                    If anim2.StopPosition > anim.StopPosition Then anim = anim2
                End If
            End If
        Next
        Return anim
    End Function
    ''' <summary>
    ''' pos must equal a start or stop exactly as a Single, so a position that differs only by
    ''' rounding does not match.
    ''' </summary>
    Public Function FindAtKeyFrame(ByVal obj As GraphicsObject, ByVal pos As Single) As GraphicsAnimation()
        Dim list As New List(Of GraphicsAnimation)
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations(i), GraphicsAnimation)
            If Object.ReferenceEquals(anim2.CurrentObject, obj) AndAlso (anim2.StartPosition = pos Or anim2.StopPosition = pos) Then
                list.Add(anim2)
            End If
        Next
        Return list.ToArray
    End Function
    Public Function Find(ByVal obj As GraphicsObject) As GraphicsAnimation()
        Dim list As New List(Of GraphicsAnimation)
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If Object.ReferenceEquals(anim2.CurrentObject, obj) Then
                list.Add(anim2)
            End If
        Next
        Return list.ToArray
    End Function
    ''' <summary>
    ''' Collects the distinct start and stop positions, always including 0, sorted ascending. A
    ''' Nothing obj or prop matches everything. For example, spans 1–3 and 3–4 give 0, 1, 3, 4.
    ''' </summary>
    Public Function GetKeyFrames(ByVal obj As GraphicsObject, ByVal prop As String) As Single()
        Dim list As New List(Of Single)
        list.Add(0.0F)
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If obj Is Nothing OrElse Object.ReferenceEquals(anim2.CurrentObject, obj) Then
                If prop Is Nothing OrElse anim2.Property = prop Then
                    If Not list.Contains(anim2.StartPosition) Then list.Add(anim2.StartPosition)
                    If Not list.Contains(anim2.StopPosition) Then list.Add(anim2.StopPosition)
                End If
            End If
        Next
        list.Sort()
        Return list.ToArray
    End Function
    ''' <summary>
    ''' Returns the largest stop position among animations with this property name, or 0 if none has
    ''' a stop above 0.
    ''' </summary>
    Public Function GetDurationByProperty(ByVal prop As String) As Single
        Dim d As Single = 0.0F
        For i As Integer = 0 To Me.m_Animations.Count - 1
            Dim anim2 As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
            If anim2.Property = prop AndAlso anim2.StopPosition > d Then
                d = anim2.StopPosition
            End If
        Next
        Return d
    End Function
    ''' <summary>
    ''' Reads the value directly from the property store. Tick and the Refresh methods use this
    ''' list, while the search methods use the cached field.
    ''' </summary>
    Public ReadOnly Property Animations() As GraphicsPropertiesList
        Get
            Return CType(Me.GetProperty(ANIMATIONS_PROPERTY).Value, GraphicsPropertiesList)
        End Get
    End Property
    ''' <summary>
    ''' Time is reset and the state set to Running before the animations start. An earlier pending
    ''' flag is not cleared here.
    ''' </summary>
    Public Sub Begin()
        SyncLock Me.m_Lock
            Me.m_ClockTime = 0.0F
            Me.SetState(GraphicsTimelineState.Running)
            For i As Integer = 0 To Me.m_Animations.Count - 1
                Dim anim As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
                anim.Begin()
            Next
        End SyncLock
    End Sub
    ''' <summary>
    ''' Animations finish before the state becomes Stopped. That step sets the pending flag only if
    ''' the state was not already Stopped.
    ''' </summary>
    Public Sub Finish()
        SyncLock Me.m_Lock
            For i As Integer = 0 To Me.m_Animations.Count - 1
                Dim anim As GraphicsAnimation = CType(Me.m_Animations.Item(i), GraphicsAnimation)
                anim.Finish()
            Next
            Me.SetState(GraphicsTimelineState.Stopped)
            Me.m_ClockTime = 0.0F
        End SyncLock
    End Sub
    Public Sub Tick()
        ' Timestamp is the current time in 100-nanosecond units, taken before this tick advances
        ' it. For example, 0.5 s gives 5,000,000.
        Me.m_Timestamp = Me.m_ClockTime * 10000000!
        ' Nothing is rendered or advanced while the state is Stopped or None. Running and Holding
        ' both render.
        If Not (Me.m_State = GraphicsTimelineState.Stopped Or Me.m_State = GraphicsTimelineState.None) Then
            Dim anims As GraphicsPropertiesList = Me.Animations
            ' Assumes everything has ended. Any animation before its stop, or with infinite
            ' duration, makes the result Running. Otherwise an active animation makes it Holding.
            Dim newState As GraphicsTimelineState = GraphicsTimelineState.Stopped
            For i As Integer = 0 To anims.Count - 1
                Dim anim As GraphicsAnimation = CType(anims.Item(i), GraphicsAnimation)
                anim.Render(Me, Me.m_ClockTime)
                If (anim.StopPosition > Me.m_ClockTime) Or anim.StopPosition = GraphicsAnimation.INFINITE_DURATION Then
                    newState = GraphicsTimelineState.Running
                ElseIf anim.IsActive Then
                    ' Holding is set only over Stopped, so once any animation makes the result
                    ' Running, later ones cannot lower it.
                    If newState = GraphicsTimelineState.Stopped Then newState = GraphicsTimelineState.Holding
                End If
            Next
            ' When every animation has ended and none is active, Finish stops the timeline and
            ' resets time, and no PositionChanged is raised for this tick.
            If newState = GraphicsTimelineState.Stopped Then
                Me.Finish()
                Exit Sub
            Else
                ' Tick applies only a move into Holding. A result of Running does not change a
                ' Holding state back.
                If Me.m_State <> newState And newState = GraphicsTimelineState.Holding Then
                    Me.SetState(GraphicsTimelineState.Holding)
                End If
            End If
            Me.OnPositionChanged()
            ' Time advances after rendering, so the first tick after Begin renders at time 0.
            Me.m_ClockTime += Me.m_Interval
        End If
    End Sub
    Public ReadOnly Property Timestamp As Long
        Get
            Return Me.m_Timestamp
        End Get
    End Property
    Public Sub RefreshReferences()
        Dim anims As GraphicsPropertiesList = Me.Animations
        For i As Integer = 0 To anims.Count - 1
            Dim anim As GraphicsAnimation = CType(anims.Item(i), GraphicsAnimation)
            anim.RefreshProperty()
        Next
    End Sub
    Public Sub RefreshObjectNames()
        Dim anims As GraphicsPropertiesList = Me.Animations
        For i As Integer = 0 To anims.Count - 1
            Dim anim As GraphicsAnimation = CType(anims.Item(i), GraphicsAnimation)
            anim.RefreshObjectName()
        Next
    End Sub
    ''' <summary>
    ''' Finish runs and the clock is cleared before base disposal. The clock handlers check m_Clock
    ''' for Nothing under the lock, so a later event does nothing.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        Me.Finish()
        Me.m_Clock = Nothing
        SyncLock Me.m_Lock
            MyBase.DisposeInternal()
        End SyncLock
    End Sub
    ''' <summary>
    ''' Runs Tick under the lock so it cannot overlap Begin, Finish or disposal.
    ''' </summary>
    Private Sub m_Clock_FrameTick(sender As Object, e As EventArgs) Handles m_Clock.FrameTick
        SyncLock Me.m_Lock
            If Not Me.m_Clock Is Nothing Then
                Me.Tick()
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Restarts only when RestartOnClock is set and the clock is running, so Pause does nothing
    ''' here. Play raises this event even when the clock is already running, so each Play call
    ''' restarts the timeline.
    ''' </summary>
    Private Sub m_Clock_RunningChanged(sender As Object, e As EventArgs) Handles m_Clock.RunningChanged
        SyncLock Me.m_Lock
            If Not Me.m_Clock Is Nothing Then
                If Me.m_ClockRestart Then
                    If Me.m_Clock.Running() Then
                        Me.Finish()
                        Me.Begin()
                    End If
                End If
            End If
        End SyncLock
    End Sub
End Class
