''' <summary>
''' Holds a rectangle as an origin point and a size, with X, Y, Width and Height as read-only Double
''' views of those two fields. Equality compares all four values exactly, so two rectangles differ
''' if any one coordinate differs. A NaN coordinate makes a rectangle unequal even to itself. Native
''' calls that return CGRect fill its fields in declaration order.
''' </summary>
Public Structure CGRect
    Public origin As CGPoint
    Public size As CGSize
    
    Public Shared ReadOnly Empty As CGRect
    
    Public ReadOnly Property X() As Double
        Get
            Return origin.X
        End Get
    End Property
    
    Public ReadOnly Property Y() As Double
        Get
            Return origin.Y
        End Get
    End Property
    
    Public ReadOnly Property Width() As Double
        Get
            Return size.Width
        End Get
    End Property
    
    Public ReadOnly Property Height() As Double
        Get
            Return size.Height
        End Get
    End Property
    
    Public Shared Operator =(ByVal left As CGRect, ByVal right As CGRect) As Boolean
        If left.X <> right.X OrElse left.Y <> right.Y OrElse left.Width <> right.Width OrElse left.Height <> right.Height Then
            Return False
        End If
        Return True
    End Operator
    
    Public Shared Operator <>(ByVal left As CGRect, ByVal right As CGRect) As Boolean
        Return Not left = right
    End Operator
    
End Structure
