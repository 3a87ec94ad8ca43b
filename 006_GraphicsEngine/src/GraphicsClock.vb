''' <summary>
''' Raises frame events at a fixed rate when a caller invokes Tick. Tick always raises ClockTick,
''' and it raises FrameTick only while the clock is running. Pause and Play set the running flag and
''' raise RunningChanged on every call, even when the flag does not change. Restart only raises
''' ClockRestart and changes no state. The clock starts in the running state. Interval is computed
''' once in the constructor from the rate's ToInterval, and FPS and Interval cannot be changed
''' afterward. Subclasses can override the On methods to intercept each event.
''' </summary>
Public Class GraphicsClock
    Public Event FrameTick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ClockTick(ByVal sender As Object, ByVal e As EventArgs)
    Public Event RunningChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event ClockRestart(ByVal sender As Object, ByVal e As EventArgs)

    Protected Overridable Sub OnFrameTick()
        RaiseEvent FrameTick(Me, EventArgs.Empty)
    End Sub
    Protected Overridable Sub OnRunningChanged()
        RaiseEvent RunningChanged(Me, EventArgs.Empty)
    End Sub
    Protected Overridable Sub OnClockTick()
        RaiseEvent ClockTick(Me, EventArgs.Empty)
    End Sub
    Protected Overridable Sub OnClockRestart()
        RaiseEvent ClockRestart(Me, EventArgs.Empty)
    End Sub

    Private m_Running As Boolean = True
    Public ReadOnly Property Running As Boolean
        Get
            Return m_Running
        End Get
    End Property

    Public Sub Restart()
        OnClockRestart()
    End Sub

    Public Sub Tick()
        OnClockTick()
        If m_Running Then
            OnFrameTick()
        End If
    End Sub
    Public Sub Pause()
        m_Running = False
        OnRunningChanged()
    End Sub
    Public Sub Play()
        m_Running = True
        OnRunningChanged()
    End Sub

    Private m_FPS As GraphicsRational
    Public ReadOnly Property FPS As GraphicsRational
        Get
            Return m_FPS
        End Get
    End Property

    Private m_Interval As Integer
    Public ReadOnly Property Interval As Integer
        Get
            Return m_Interval
        End Get
    End Property

    Public Sub New(ByVal fps As GraphicsRational)
        m_FPS = fps
        m_Interval = fps.ToInterval
    End Sub
End Class
