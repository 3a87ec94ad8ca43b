' Base class for a surface that shows decoded video. Subclasses override Lock and Unlock around
' direct access to a FrameBuffer, or override CopyFromI420 to take a decoded frame; the base
' versions do nothing, and Lock returns Nothing. Lifetime is reference counted: the constructor
' takes the first reference, AddRef and Release adjust the count atomically, and the Release that
' brings it to zero disposes the surface.
Imports System.Threading
Imports System.Drawing
Public MustInherit Class WebRTCVideoSurface
    Inherits WebRTCBase
    ''' <summary>
    ''' Fixed at construction, whereas the display size fields below are protected so that
    ''' subclasses can change them.
    ''' </summary>
    Private m_Width As Integer
    Private m_Height As Integer

    Protected m_DisplayWidth As Integer
    Protected m_DisplayHeight As Integer

    Protected m_Timestamp As Long

    Public Overridable Function Lock() As FrameBuffer
        Return Nothing
    End Function

    Public Overridable Sub Unlock()

    End Sub

    Public Overridable Sub CopyFromI420(ByVal i As FrameBuffer)

    End Sub


    Public ReadOnly Property Width As Integer
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return m_Height
        End Get
    End Property

    Public ReadOnly Property DisplayWidth As Integer
        Get
            Return m_DisplayWidth
        End Get
    End Property

    Public ReadOnly Property DisplayHeight As Integer
        Get
            Return m_DisplayHeight
        End Get
    End Property

    Public Property Timestamp As Long
        Get
            Return m_Timestamp
        End Get
        Set(ByVal value As Long)
            m_Timestamp = value
        End Set
    End Property

    Public Sub New(ByVal w As Integer, ByVal h As Integer, ByVal dw As Integer, ByVal dh As Integer)
        m_Width = w
        m_Height = h
        m_DisplayWidth = dw
        m_DisplayHeight = dh
        ' The creator holds this first reference and must balance it with one Release.
        AddRef()
    End Sub

    Public ReadOnly Property Size As Size
        Get
            Dim sz As New Size(m_Width, m_Height)
            Return sz
        End Get
    End Property

    Public ReadOnly Property DisplaySize As Size
        Get
            Dim sz As New Size(m_DisplayWidth, m_DisplayHeight)
            Return sz
        End Get
    End Property

    ''' <summary>
    ''' Declared after the constructor, but field initializers run before the constructor body, so
    ''' the count is 1 once New returns.
    ''' </summary>
    Private m_RefCount As Integer = 0

    Public Sub AddRef()
        Interlocked.Increment(m_RefCount)
    End Sub

    Public Sub Release()
        Dim v As Integer = Interlocked.Decrement(m_RefCount)
        If (v <= 0) Then
            Me.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' This is only a snapshot, because other threads may change the count right after it is read.
    ''' </summary>
    Public ReadOnly Property RefCount As Integer
        Get
            Return m_RefCount
        End Get
    End Property

End Class
