''' <summary>
''' A geometric shape (Rectangle, Circle, etc). 
''' </summary>
Public MustInherit Class GraphicsShapeResource
    Inherits GraphicsResource

 
    ''' <summary>
    ''' Set only by the constructor, but subclasses can replace it because it is Protected.
    ''' </summary>
    Protected m_Properties As GraphicsShapeProperties

 
    ''' <summary>
    ''' Creates the object
    ''' </summary>
    ''' <param name="props">A GraphicsShapeProperties describing the shape</param>
    Public Sub New(ByVal props As GraphicsShapeProperties)
        m_Properties = props
    End Sub

 

    Public ReadOnly Property Properties() As GraphicsShapeProperties
        Get
            Return m_Properties
        End Get
    End Property

End Class
