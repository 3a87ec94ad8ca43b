''' <summary>
''' Creates dummy devices, each given the factory's frame rate, fixed here at 60/1.
''' </summary>
Public Class DummyFactory
    Inherits GraphicsFactory

    Public Sub New()
        MyBase.New(New GraphicsRational(60, 1))
    End Sub
    Public Overrides Function CreateDevice() As GraphicsDevice
        Return New DummyDevice(m_FPS)
    End Function
End Class
