''' <summary>
''' Supplies one fixed composition, set at construction, as the owning composition for every
''' property in the set.
''' </summary>
Public MustInherit Class GraphicsCompositionProperties
    Inherits GraphicsProperties

    Protected m_Composition As GraphicsCompositionBase

    Public Sub New(ByVal c As GraphicsCompositionBase)
        m_Composition = c
    End Sub

    Protected Overrides Function GetCompositionForProperty(ByVal p As GraphicsProperty) As GraphicsCompositionBase
        Return m_Composition
    End Function
End Class
