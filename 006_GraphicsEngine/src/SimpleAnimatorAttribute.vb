''' <summary>
''' Step animator with no blending: returns fromValue below position 1 and toValue from 1 upward, so
''' 0.99 still gives fromValue.
''' </summary>
Public Class SimpleAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        If position < 1.0 Then
            Return fromValue
        Else
            Return toValue
        End If
    End Function
End Class
