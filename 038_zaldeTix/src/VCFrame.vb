''' <summary>
''' Represents a data frame (Video, Audio, Data, etc.)  
''' </summary>
''' <remarks>A frame consists of two parts. 1. Meta Data (PTS, Dimensions, etc) 2. Data.  Frame objects have a Pool.  If the
''' pool is set, the frame object will return itself to the pool when the ReleaseFrame() function is called.  The pool
''' will then dispose of the instance.</remarks>
Public MustInherit Class VCFrame
    Inherits VCBase

    Private m_Pool As VCFramePool
    ''' <summary>
    ''' Starts at 1 for the reference held by whoever created the frame.
    ''' </summary>
    Private m_RefCount As Integer = 1

    ''' <summary>
    ''' The presentation timestamp of this frame.  The value is in ticks, which represent
    ''' 100 nano-seconds.
    ''' </summary>
    ''' <remarks>This value is used during conversion (Decoding/Encoding) and during rendering.  
    ''' This value should increase in time.  
    ''' </remarks>
    Public MustOverride Property Timestamp() As Long

    ''' <summary>
    ''' The duration of the frame represented in ticks.
    ''' </summary>
    ''' <remarks>This value is used during encoding.  For instance, setting the duration of an audio sample lasting
    ''' 1 second would be specified here.</remarks>
    Public MustOverride Property Duration() As Long
    Public MustOverride ReadOnly Property Info() As VCInfo
    Public MustOverride Function GetBuffer(ByVal index As Integer) As VCBuffer

    Protected Sub New()

    End Sub

    Public Overridable ReadOnly Property KeyFrame() As Boolean
        Get
            Return False
        End Get

    End Property

    Public Property Pool() As VCFramePool
        Get
            Return m_Pool
        End Get
        Set(ByVal Value As VCFramePool)
            m_Pool = Value
        End Set
    End Property

    ''' <summary>
    ''' Interlocked keeps the count correct when AddRef and Release are called from different
    ''' threads.
    ''' </summary>
    Public Sub AddRef()
        System.Threading.Interlocked.Increment(m_RefCount)
    End Sub

    ''' <summary>
    ''' With a pool set, falling to 1 hands the frame back to the pool. Falling to 0 or below
    ''' disposes it. For example, after one AddRef (count 2), a Release brings it to 1 and returns
    ''' it to the pool. Without a pool, a Release from 1 disposes the frame.
    ''' </summary>
    Public Sub Release()
        Dim c As Integer = System.Threading.Interlocked.Decrement(m_RefCount)
        If m_Pool IsNot Nothing AndAlso c = 1 Then
            m_Pool.ReturnFrame(Me)
        End If
        If c <= 0 Then
            Dispose()
        End If
    End Sub


End Class
