' Builds a GDIDevice that receives the GraphicsRational this factory was constructed with.
Imports GraphicsEngine

Public Class GDIFactory

    Inherits GraphicsFactory

    Public Sub New(ByVal fps As GraphicsRational)
        MyBase.New(fps)
    End Sub

    Public Overrides Function CreateDevice() As GraphicsDevice
        Return New GDIDevice(m_FPS)
    End Function

End Class
