' Wraps a GDISurface as an effect input. Its rectangle always starts at (0, 0) and spans the
' surface's size, and DrawEffect uses that rectangle as a drawing offset.
Imports GraphicsEngine

Public Class GDIEffectSurface

    Inherits GraphicsEffectSurface

    Private m_Surface As GDISurface

    Public Overrides Function GetRectangle() As GraphicsRectangleF
        Return New GraphicsRectangleF(0, 0, m_Surface.Size.Width, m_Surface.Size.Height)
    End Function

    Public ReadOnly Property Surface As GDISurface
        Get
            Return m_Surface
        End Get
    End Property

    Public Sub New(ByVal s As GDISurface)
        m_Surface = s
    End Sub

End Class
