' Base class for video output surfaces that keep a coded size and a separate display size and are
' shared by reference count. Subclasses provide Lock, Unlock and CopyFromI420; the versions here
' do nothing, and Lock returns Nothing. The constructor takes the first reference and each further
' holder calls AddRef. The Release call that brings the count to zero or below disposes the
' surface.
Imports System.Threading

Public MustInherit Class WebRTCVideoSurface
    Inherits WebRTCBase


    Private m_Width As Integer
    Private m_Height As Integer

    Protected m_DisplayWidth As Integer
    Protected m_DisplayHeight As Integer


    Public Overridable Function Lock() As FrameBuffer
        Return Nothing
    End Function
    Public Overridable Sub Unlock()
    End Sub
    Public Overridable Sub CopyFromI420(ByVal i As FrameBuffer)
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
    Public ReadOnly Property DisplayWidth() As Integer
        Get
            Return m_DisplayWidth
        End Get
    End Property
    Public ReadOnly Property DisplayHeight() As Integer
        Get
            Return m_DisplayHeight
        End Get
    End Property

    Protected m_Timestamp As Long
    ''' <summary>
    ''' Neither this class nor its constructor reads this value; it is there for callers and
    ''' subclasses.
    ''' </summary>
    Public Property Timestamp() As Long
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

        ' The creator holds this first reference and must balance it with Release.
        AddRef()
    End Sub
    Public ReadOnly Property Size() As System.Drawing.Size
        Get

            Return New System.Drawing.Size(m_Width, m_Height)
        End Get
    End Property
    Public ReadOnly Property DisplaySize() As System.Drawing.Size
        Get

            Return New System.Drawing.Size(m_DisplayWidth, m_DisplayHeight)
        End Get
    End Property
    Private m_RefCount As Integer = 0

    Public Sub AddRef()
        Interlocked.Increment(m_RefCount)
    End Sub
    Public Sub Release()
        Dim v As Integer = Interlocked.Decrement(m_RefCount)
        ' Using the value returned by Decrement, rather than rereading the field, means each
        ' release acts on its own result even while other threads change the count.
        If (v <= 0) Then
            Me.Dispose()
        End If
    End Sub

    Public ReadOnly Property RefCount() As Integer
        Get
            ' A plain read, which another thread's AddRef or Release can make stale at once.
            Return m_RefCount
        End Get
    End Property

End Class
