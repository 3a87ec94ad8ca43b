''' <summary>
''' Draws a white outline 2 wide over the surface as a guide frame. On a surface exactly 1920 high,
''' it spans the full height between two fixed fractions of the width. Otherwise it is inset by 5%
''' on each side, e.g. a surface 1920 wide and 1080 high gives a rectangle at 96, 54 sized 1728 by
''' 972.
''' </summary>
<GraphicsXMLAttribute("SafeArea", True)> _
Public Class SafeAreaObject
    Inherits GraphicsObject

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub OnRender(ByVal ctx As GraphicsContext)
        ctx.Clear(Surface, ColorF.Transparent)
        ctx.BeginRender(Surface)

        Using b As GraphicsBrush = New GraphicsBrush(m_Composition)
            b.Type = GraphicsBrushType.Color
            b.Color = ColorF.White

            Using s As New GraphicsStrokeStyle(m_Composition)
                Dim r As GraphicsRectangleProperties = Nothing
                r.StrokeStyle = s
                r.Brush = b
                r.StrokeWidth = 2

                ' Tests the height only, whatever the width.
                If Surface.Size.Height = 1920 Then
                    Dim x As Single = 0.34173506F
                    Dim w As Single = 0.3165299F

                    r.Rectangle = New GraphicsRectangleF(Surface.Size.Width * x, 0, Surface.Size.Width * w, Surface.Size.Height)
                Else
                    r.Rectangle = New GraphicsRectangleF(Surface.Size.Width * 0.05, _
                                                     Surface.Size.Height * 0.05, _
                                                     Surface.Size.Width * 0.9, _
                                                     Surface.Size.Height * 0.9)
                End If

                ctx.DrawRectangle(r)
            End Using
        End Using
        ctx.EndRender()
    End Sub
End Class
