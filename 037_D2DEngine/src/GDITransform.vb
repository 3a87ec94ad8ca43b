' Transform resource that only keeps the properties it was constructed with.
Imports GraphicsEngine

Public Class GDITransform

    Inherits GraphicsTransformResource

    Private m_Props As GraphicsTransformProperties

    Public Sub New(ByVal props As GraphicsTransformProperties)
        m_Props = props
    End Sub

End Class
