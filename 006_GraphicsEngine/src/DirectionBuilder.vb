''' <summary>
''' A base builder object that allows for setting a 
''' primary animation direction
''' </summary>
Public MustInherit Class DirectionBuilder
    Inherits GraphicsAnimationBuilder

    Public Const DIRECTION_PROPERTY As String = "Direction"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        ' Registered as a static property defaulting to Left, so Direction is written to XML only
        ' when it differs from Left.
        AddProperty(DIRECTION_PROPERTY, GraphicsDirection.Left)
    End Sub

    ''' <summary>
    ''' Returns or sets the main animation direction
    ''' </summary>
    Public Property Direction() As GraphicsDirection
        Get
            Return CType(Me.GetProperty(DIRECTION_PROPERTY).Value, GraphicsDirection)
        End Get
        Set(ByVal value As GraphicsDirection)
            Me.GetProperty(DIRECTION_PROPERTY).Value = value
        End Set
    End Property

End Class
