''' <summary>
''' Abstract base for effect surfaces, each reporting its own rectangle.
''' </summary>
Public MustInherit Class GraphicsEffectSurface
    Inherits GraphicsBase
    Public MustOverride Function GetRectangle() As GraphicsRectangleF
End Class
