''' <summary>
''' Animator that blends two colors channel by channel for a position, taking each endpoint either
''' as a ColorF or as another value passed to ColorF.FromString.
''' </summary>
Public Class ColorFAnimatorAttribute
    Inherits GraphicsAnimatorAttribute
    Public Overrides Function Animate(ByVal position As Single, ByVal fromValue As Object, ByVal toValue As Object) As Object
        Dim fromColor As ColorF
        Dim toColor As ColorF
        If TypeOf fromValue Is ColorF Then
            fromColor = CType(fromValue, ColorF)
        Else
            fromColor.FromString(fromValue)
        End If
        If TypeOf toValue Is ColorF Then
            toColor = CType(toValue, ColorF)
        Else
            toColor.FromString(toValue)
        End If
        Dim renColor As New ColorF
        ' Each channel is from + (to - from) * position. For example, R from 0.2 to 0.6 at
        ' position 0.5 gives 0.2 + 0.4 * 0.5 = 0.4, and alpha is blended the same way.
        renColor.R = fromColor.R + ((toColor.R - fromColor.R) * position)
        renColor.G = fromColor.G + ((toColor.G - fromColor.G) * position)
        renColor.B = fromColor.B + ((toColor.B - fromColor.B) * position)
        renColor.A = fromColor.A + ((toColor.A - fromColor.A) * position)
        Return renColor
    End Function
End Class
