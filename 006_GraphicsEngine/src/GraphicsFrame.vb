''' <summary>
''' Holds frame metadata. Width and height are fixed at construction, while timestamp, event type
''' and timeline state are replaced together through Update. A companion abstract destination hands
''' frames out to callers and takes them back.
''' </summary>
Public MustInherit Class GraphicsFrame
    Private m_Width As Integer
    Private m_Height As Integer
    Private m_Timestamp As Long
    Private m_TimelineState As GraphicsTimelineState
    Private m_EventType As GraphicsEventType

    Public Sub New(ByVal w As Integer, ByVal h As Integer)
        m_Width = w
        m_Height = h
    End Sub

    Public ReadOnly Property Timestamp() As Long
        Get
            Return m_Timestamp
        End Get
    End Property

    Public ReadOnly Property TimelineState() As GraphicsTimelineState
        Get
            Return m_TimelineState
        End Get
    End Property

    Public ReadOnly Property EventType() As GraphicsEventType
        Get
            Return m_EventType
        End Get
    End Property

    ''' <summary>
    ''' Overwrites all three per-frame fields in one call, so a reused frame is relabelled in one
    ''' step rather than field by field.
    ''' </summary>
    Public Sub Update(ByVal t As Long, ByVal e As GraphicsEventType, ByVal s As GraphicsTimelineState)
        m_EventType = e
        m_Timestamp = t
        m_TimelineState = s
    End Sub

    Public ReadOnly Property Width() As Integer
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property
End Class

''' <summary>
''' Destination that hands out frames: callers obtain one from GetNextFrame and give it back through
''' ReturnFrame, while storage is left to subclasses.
''' </summary>
Public MustInherit Class GraphicsFrameDestination
    Inherits GraphicsDestination

    Public MustOverride Function GetNextFrame() As GraphicsFrame
    Public MustOverride Sub ReturnFrame(ByVal s As GraphicsFrame)

    Public Sub New(ByVal dev As GraphicsDevice)
        MyBase.New(dev)
    End Sub
End Class
