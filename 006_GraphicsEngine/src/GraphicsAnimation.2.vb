' Interpolates between two values of a type at a blend position, so animation code can tween a
' property without knowing its type. GetAnimator returns one of three shared instances for Single,
' String and Boolean. For any other type it reads a GraphicsAnimatorAttribute placed on the type
' itself, such as one of the vector or range animators below. The linear Animate overrides cast
' both ends to their type and compute from + (to - from) * position for each component, while the
' Boolean animator switches at the midpoint.
Imports System.Reflection

Public MustInherit Class GraphicsAnimatorAttribute
    Inherits System.Attribute
    ''' <summary>
    ''' These instances are shared and reused on every lookup, so the built-in types never go
    ''' through reflection.
    ''' </summary>
    Private Shared m_SingleAnimator As SingleAnimatorAttribute = New SingleAnimatorAttribute()
    Private Shared m_SimpleAnimator As SimpleAnimatorAttribute = New SimpleAnimatorAttribute()
    Private Shared m_BooleanAnimator As BooleanAnimatorAttribute = New BooleanAnimatorAttribute()
    Protected Sub New()

    End Sub

    ''' <summary>
    ''' Returns Nothing when a non-built-in type carries no animator attribute, so callers must
    ''' treat Nothing as not animatable. When several attributes match, only the first one returned
    ''' is used.
    ''' </summary>
    Public Shared Function GetAnimator(ByVal t As Type) As GraphicsAnimatorAttribute
        If t Is GetType(Single) Then
            Return m_SingleAnimator
        ElseIf t Is GetType(String) Then
            Return m_SimpleAnimator
        ElseIf t Is GetType(Boolean) Then
            Return m_BooleanAnimator
        Else
            ' Filtering on the abstract base type matches any derived animator attribute, and
            ' passing True also searches the base classes of t.
            Dim animAttributes As Object() = t.GetCustomAttributes(GetType(GraphicsAnimatorAttribute), True)
            If animAttributes Is Nothing OrElse animAttributes.Length = 0 Then
                Return Nothing
            Else
                Return DirectCast(animAttributes(0), GraphicsAnimatorAttribute)
            End If
        End If
    End Function

    ''' <summary>
    ''' For the linear implementations, position 0 yields fromValue and position 1 yields toValue.
    ''' </summary>
    Public MustOverride Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object


End Class

Public Class SingleAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim f0 As Single = CType(fromValue, Single)
        Dim f1 As Single = CType(toValue, Single)
        ' For example, from 10 to 20 at position 0.25 gives 10 + 10 * 0.25 = 12.5. Position is not
        ' clamped, so values outside 0..1 extrapolate.
        Return f0 + (f1 - f0) * position
    End Function
End Class

Public Class BooleanAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim v0 As Boolean = CType(fromValue, Boolean)
        Dim v1 As Boolean = CType(toValue, Boolean)
        ' Booleans cannot be blended, so the value snaps: position 0.49 returns fromValue and 0.5
        ' returns toValue.
        If position >= 0.5 Then
            Return v1
        Else
            Return v0
        End If
    End Function
End Class

Public Class VectorAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim v0 As GraphicsVector = CType(fromValue, GraphicsVector)
        Dim v1 As GraphicsVector = CType(toValue, GraphicsVector)
        ' X, Y and Z are each interpolated on their own with the same formula; for example, X
        ' going from 0 to 4 at 0.5 gives 2.
        Return New GraphicsVector() With {.X = v0.X + (v1.X - v0.X) * position, .Y = v0.Y + (v1.Y - v0.Y) * position, .Z = v0.Z + (v1.Z - v0.Z) * position}
    End Function
End Class

Public Class RangeAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim v0 As GraphicsRange = CType(fromValue, GraphicsRange)
        Dim v1 As GraphicsRange = CType(toValue, GraphicsRange)
        ' Both corners of the range are interpolated component by component, so the range moves
        ' and resizes together.
        Return New GraphicsRange() With {.X0 = v0.X0 + (v1.X0 - v0.X0) * position, .Y0 = v0.Y0 + (v1.Y0 - v0.Y0) * position, .X1 = v0.X1 + (v1.X1 - v0.X1) * position, .Y1 = v0.Y1 + (v1.Y1 - v0.Y1) * position}
    End Function
End Class

Public Class Vector2AnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim v0 As GraphicsVector2 = CType(fromValue, GraphicsVector2)
        Dim v1 As GraphicsVector2 = CType(toValue, GraphicsVector2)
        ' This is the two-component form of the vector interpolation.
        Return New GraphicsVector2() With {.X = v0.X + (v1.X - v0.X) * position, .Y = v0.Y + (v1.Y - v0.Y) * position}
    End Function
End Class
