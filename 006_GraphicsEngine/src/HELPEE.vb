''' <summary>
''' Gives the engine its own exception type, plus shared helpers for angle units, preset frame sizes
''' and linear gradient geometry. The degree and radian converters feed both AngleToPoints overloads
''' and PointsToAngle. GetSizeFromFormat and GetFormatFromSize map between GraphicsFormat values and
''' pixel sizes, and the five formats named there survive a round trip through both.
''' </summary>
Public Class GraphicsException : Inherits Exception
  Public Sub New(ByVal message As String)
    MyBase.New(message)
  End Sub
End Class

Public Class GraphicsHelper
  Public Shared Function RadiansToDegrees(ByVal radians As Single) As Single
    Return CSng((radians * 180) / Math.PI)
  End Function

  Public Shared Function DegreesToRadians(ByVal degrees As Single) As Single
    Return CSng((degrees * Math.PI) / 180)
  End Function

  Public Shared Function GetSizeFromFormat(ByVal fmt As GraphicsFormat) As GraphicsSize
    ' Matches on the text of the enum name, and the first match wins; a name containing none of
    ' these strings, HD720 included, gives 1280 by 720.
    If fmt.ToString.Contains("HD1080") Then Return New GraphicsSize(1920, 1080)
    If fmt.ToString.Contains("UHD2160") Then Return New GraphicsSize(3840, 2160)
    If fmt.ToString.Contains("VERTICALHD1920") Then Return New GraphicsSize(3412, 1920)
    If fmt.ToString.Contains("UHD8K4320") Then Return New GraphicsSize(7680, 4320)
    Return New GraphicsSize(1280, 720)
  End Function

  Public Shared Function GetFormatFromSize(ByVal sz As GraphicsSize) As GraphicsFormat
    ' Only the height is examined, so 1920 by 1080 and any unlisted height both give HD1080, and
    ' 3412 by 1920 gives VERTICALHD1920.
    Select Case sz.Height
      Case 2160
        Return GraphicsFormat.UHD2160
      Case 720
        Return GraphicsFormat.HD720
      Case 1920
        Return GraphicsFormat.VERTICALHD1920
      Case 4320
        Return GraphicsFormat.UHD8K4320
      Case Else
        Return GraphicsFormat.HD1080
    End Select
  End Function

  Public Shared Function MinSingle(ByVal inp As Single, ByVal min As Single) As Single
    ' NaN would fail the comparison below and pass through unchanged, so it is mapped to min
    ' explicitly.
    If Single.IsNaN(inp) Then Return min
    If inp < min Then Return min Else Return inp
  End Function

  ''' <summary>
  ''' Computes gradient start and end points in the unit square for a given angle, returned as
  ''' {startX, startY, endX, endY}. For 0 degrees, x is √2 ≈ 1.414 and y is 0, so x_ becomes 0.707 −
  ''' 0.5 = 0.207 while y_ stays 0. The start (−0.207, 0) and the end (1.207, 0) are then pulled to
  ''' x = 0 and x = 1, which gives {0, 0, 1, 0}.
  ''' </summary>
  Public Shared Function AngleToPoints(ByVal angle As Single) As Single()
    Dim a As Single = GraphicsHelper.DegreesToRadians(angle)
    Dim x As Single = CSng(Math.Cos(a) * Math.Sqrt(2))
    Dim y As Single = CSng(Math.Sin(a) * Math.Sqrt(2))

    Dim x_ As Single = x / 2
    Dim y_ As Single = y / 2
    ' A component that is exactly zero gets no half-unit shift, which is why y stays at 0 in the
    ' 0-degree case.
    If x_ <> 0 Then x_ = CSng(x_ - 0.5)
    If y_ <> 0 Then y_ = CSng(y_ - 0.5)

    Dim s_x As Single = -x_
    Dim s_y As Single = -y_
    Dim e_x As Single = x - x_
    Dim e_y As Single = y - y_

    Dim a1 As Single = GraphicsHelper.DegreesToRadians(angle Mod 180)

    ' An end outside 0..1 in x is moved to that edge, shifting y along the tangent of the angle
    ' mod 180. The y checks below then move an end outside 0..1 in y to that edge, shifting x by
    ' Cos(a1) times the overshoot.
    If s_x < 0 Then
      Dim yW As Single = CSng(s_y - Math.Tan(a1) * s_x)
      s_x = 0
      s_y = yW
    End If

    If s_x > 1 Then
      Dim yW As Single = CSng(s_y + Math.Tan(a1) * (1 - s_x))
      s_x = CSng(1)
      s_y = yW
    End If

    If e_x < 0 Then
      Dim yW As Single = CSng(e_y - Math.Tan(a1) * e_x)
      e_x = 0
      e_y = yW
    End If

    If e_x > 1 Then
      Dim yW As Single = CSng(e_y + Math.Tan(a1) * (1 - e_x))
      e_x = 1
      e_y = yW
    End If

    If s_y < 0 Then
      Dim xW As Single = CSng(s_x - Math.Cos(a1) * s_y)
      s_y = 0
      s_x = xW
    End If

    If s_y > 1 Then
      Dim xW As Single = CSng(s_x + Math.Cos(a1) * (1 - s_y))
      s_y = 1
      s_x = xW
    End If

    If e_y < 0 Then
      Dim xW As Single = CSng(e_x - Math.Cos(a1) * e_y)
      e_y = 0
      e_x = xW
    End If

    If e_y > 1 Then
      Dim xW As Single = CSng(e_x + Math.Cos(a1) * (1 - e_y))
      e_y = 1
      e_x = xW
    End If

    Return New Single() {s_x, s_y, e_x, e_y}
  End Function

  Private Shared Function Clamp(ByVal input As Single) As Single
    If input < 0 Then Return 0
    If input > 1 Then Return 1
    Return input
  End Function

  Public Shared Function AngleToPoints(ByVal angle As Single, ByVal w As Single, ByVal h As Single) As Single()
    'http://msdn.microsoft.com/en-us/library/cc372608%28v=VS.85%29.aspx

    '       r
    '    _____
    '    |\  |
    '  h | \θ|
    '    |  \|
    '    -----

    Dim a As Single = GraphicsHelper.DegreesToRadians(angle)

    ' Uses the same construction as the unit-square overload, scaled to a w by h box by the
    ' diagonal length, with no clipping. For angle 0, w 100 and h 50, the diagonal is about 111.8,
    ' x_ is 55.9 − 50 = 5.9, and the result is about {−5.9, 0, 105.9, 0}.
    Dim rA As Single = CSng((Math.Pow(w, 2) + Math.Pow(h, 2)))
    Dim x As Single = CSng(Math.Cos(a) * Math.Sqrt(rA))
    Dim y As Single = CSng(Math.Sin(a) * Math.Sqrt(rA))

    Dim x_ As Single = x / 2
    Dim y_ As Single = y / 2
    If x_ <> 0 Then x_ = x_ - (w / 2)
    If y_ <> 0 Then y_ = y_ - (h / 2)

    Dim s_x As Single = -x_
    Dim s_y As Single = -y_
    Dim e_x As Single = x - x_
    Dim e_y As Single = y - y_

    Return New Single() {s_x, s_y, e_x, e_y}
  End Function

  Public Shared Function PointsToAngle(ByVal x0 As Single, ByVal y0 As Single, ByVal x1 As Single, ByVal y1 As Single) As Single
    Dim xA As Single = x1 - x0
    ' Atan2 gives −180 to 180 degrees, and negative values are raised by 360, so the result lies
    ' from 0 up to 360; for example, (0, 0) to (0, −1) gives −90, which is returned as 270.
    Dim angle As Single = GraphicsHelper.RadiansToDegrees(CSng(Math.Atan2(y1 - y0, xA)))
    'http://msdn.microsoft.com/en-us/library/system.math.atan2(v=vs.90).aspx
    If angle < 0 Then angle = angle + 360
    Return angle
  End Function
End Class
