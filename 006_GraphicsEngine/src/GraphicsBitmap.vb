''' <summary>
''' Bitmap resource base whose CreateResource returns the existing m_Resource instead of building
''' one.
''' </summary>
Public MustInherit Class GraphicsBitmap
    Inherits GraphicsResourceProperties

    Protected Overrides Function CreateResource() As GraphicsResource
        Return m_Resource
    End Function

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class
