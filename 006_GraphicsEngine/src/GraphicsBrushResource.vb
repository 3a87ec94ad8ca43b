''' <summary>
''' Holds the brush settings snapshot it was created with and exposes it read-only through
''' Properties.
''' </summary>
Public Class GraphicsBrushResource
    Inherits GraphicsResource

    Protected m_Properties As GraphicsBrushProperties

    Public Sub New(ByVal props As GraphicsBrushProperties)
        m_Properties = props
    End Sub

    Public ReadOnly Property Properties() As GraphicsBrushProperties
        Get
            Return m_Properties
        End Get
    End Property
End Class
