''' <summary>
''' Shared colour helpers: Brighten (used by UIButton) multiplies the red, green and blue channels
''' by a factor, and Add adds a fixed amount to each; both cap channels at 255 and return an opaque
''' colour, so (200, 100, 50) brightened by 1.5 gives (255, 150, 75).
''' </summary>
Friend Class UIFramework
    Public Shared Function Brighten(c As Color, brightness As Single) As Color
        Dim red As Integer = CSng(c.R * brightness)
        Dim green As Integer = CSng(c.G * brightness)
        Dim blue As Integer = CSng(c.B * brightness)

        If red > 255 Then
            red = 255
        End If

        If green > 255 Then
            green = 255
        End If

        If blue > 255 Then
            blue = 255
        End If

        Return Color.FromArgb(red, green, blue)
    End Function

    Public Shared Function Add(c As Color, amount As Integer) As Color
        Dim red As Integer
        Dim green As Integer
        Dim blue As Integer

        red = c.R + amount
        green = c.G + amount
        blue = c.B + amount

        If red > 255 Then
            red = 255
        End If

        If green > 255 Then
            green = 255
        End If

        If blue > 255 Then
            blue = 255
        End If

        Return Color.FromArgb(red, green, blue)
    End Function

End Class
