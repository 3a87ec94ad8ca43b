''' <summary>
''' A color as hue (degrees, 0 to 360), saturation and value (0 to 1) and alpha (0 to 255).
''' </summary>
Public Structure HSVA
    Public H As Single
    Public S As Single
    Public V As Single
    Public A As Integer

    Public Shared Function FromColor(ByVal c As Color) As HSVA
        Dim r As Single = c.R / 255.0F, g As Single = c.G / 255.0F, b As Single = c.B / 255.0F
        Dim max As Single = Math.Max(r, Math.Max(g, b))
        Dim min As Single = Math.Min(r, Math.Min(g, b))
        Dim d As Single = max - min
        Dim result As New HSVA()
        result.A = c.A
        result.V = max
        ' Saturation stays 0 for black, where max is 0, which avoids a division by zero.
        If max > 0 Then result.S = d / max
        ' For greys d is 0 and H stays 0. Otherwise the branch picks the sector of the largest
        ' channel: pure blue (0,0,1) gives 60 * (0 - 0 + 4) = 240.
        If d > 0 Then
            If max = r Then
                result.H = 60 * ((g - b) / d)
            ElseIf max = g Then
                result.H = 60 * ((b - r) / d + 2)
            Else
                result.H = 60 * ((r - g) / d + 4)
            End If
            ' Red-max colours leaning to blue come out negative, so 360 is added: (1,0,0.5) gives
            ' -30, which becomes 330.
            If result.H < 0 Then result.H += 360
        End If
        Return result
    End Function

    Public Function ToColor() As Color
        ' Mod keeps a negative H negative, so the +6 below folds it back into the range 0 to 6.
        Dim hh As Single = (H Mod 360) / 60.0F
        If hh < 0 Then hh += 6
        Dim i As Integer = Math.Floor(hh)
        Dim f As Single = hh - i
        Dim p As Single = V * (1 - S), q As Single = V * (1 - S * f), t As Single = V * (1 - S * (1 - f))
        Dim r As Single, g As Single, b As Single
        Select Case i
            Case 0 : r = V : g = t : b = p
            Case 1 : r = q : g = V : b = p
            Case 2 : r = p : g = V : b = t
            Case 3 : r = p : g = q : b = V
            Case 4 : r = t : g = p : b = V
            Case Else : r = V : g = p : b = q
        End Select
        ' CInt rounds half to even, so a channel of 0.5 gives 127.5 and becomes 128.
        Return Color.FromArgb(A, CInt(r * 255), CInt(g * 255), CInt(b * 255))
    End Function
End Structure
