' Stroke-style resource for this backend; it adds nothing to its base.
Imports GraphicsEngine

Public Class GDIStrokeStyle

    Inherits GraphicsStrokeStyleResource

End Class
