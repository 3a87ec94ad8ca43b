''' <summary>
''' Bitmap resource over a D2D1Surface. With takeOwnership True the surface is disposed with the
''' bitmap; otherwise the caller keeps and disposes it.
''' </summary>
Public Class D2D1Bitmap
    Inherits GraphicsEngine.GraphicsBitmapResource

    Private m_Surface As D2D1Surface
    Private m_TakeOwnership As Boolean

    Public Sub New(ByVal sz As GraphicsEngine.GraphicsSize, ByVal src As String, ByVal s As D2D1Surface, ByVal takeOwnership As Boolean)
        MyBase.New(sz, src)
        m_Surface = s
        m_TakeOwnership = takeOwnership
    End Sub

    Public ReadOnly Property Surface As D2D1Surface
        Get
            Return m_Surface
        End Get
    End Property

    Friend ReadOnly Property Bitmap As ID2D1Bitmap1
        Get
            Return m_Surface.Bitmap
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        If m_TakeOwnership AndAlso m_Surface IsNot Nothing Then
            m_Surface.Dispose()
        End If
        m_Surface = Nothing
        MyBase.DisposeInternal()
    End Sub

End Class
