Imports GraphicsEngine

''' <summary>
''' Creates Direct2D devices on the graphics card, using the frame rate given to the constructor.
''' </summary>
Public Class D2DFactory

    Inherits GraphicsFactory

    Public Sub New(ByVal fps As GraphicsRational)
        MyBase.New(fps)
    End Sub

    Public Overrides Function CreateDevice() As GraphicsDevice
        Return New D2D1Device(m_FPS, False)
    End Function

End Class
