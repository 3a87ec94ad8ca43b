' Rounded-rectangle helpers on System.Drawing: CreatePath builds the outline, and the fill and
' draw methods each render that path and dispose it.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Public Class GDIEX

    ''' <summary>
    ''' Runs clockwise from the top edge, with each corner drawn as an arc in a box twice the
    ''' radius. Example: r = (0, 0, 100, 50) with radius (10, 10) puts the top-right arc in (80, 0,
    ''' 20, 20), sweeping from 270 to 360 degrees; radii over half the width or height make the
    ''' corner boxes overlap.
    ''' </summary>
    Public Shared Function CreatePath(ByVal r As RectangleF, ByVal radius As PointF) As GraphicsPath
        Dim path As GraphicsPath = New GraphicsPath
        path.AddLine(r.X + radius.X, r.Y, (r.X + r.Width) - (radius.X * 2), r.Y)
        path.AddArc((r.X + r.Width) - (radius.X * 2), r.Y, radius.X * 2, radius.Y * 2, 270, 90)
        path.AddLine(r.X + r.Width, r.Y + radius.Y, r.X + r.Width, (r.Y + r.Height) - (radius.Y * 2))
        path.AddArc((r.X + r.Width) - (radius.X * 2), (r.Y + r.Height) - (radius.Y * 2), radius.X * 2, radius.Y * 2, 0, 90)
        path.AddLine((r.X + r.Width) - (radius.X * 2), r.Y + r.Height, r.X + radius.X, r.Y + r.Height)
        path.AddArc(r.X, (r.Y + r.Height) - (radius.Y * 2), radius.X * 2, radius.Y * 2, 90, 90)
        path.AddLine(r.X, (r.Y + r.Height) - (radius.Y * 2), r.X, r.Y + radius.Y)
        path.AddArc(r.X, r.Y, radius.X * 2, radius.Y * 2, 180, 90)
        path.CloseFigure()
        Return path
    End Function

    Public Shared Sub FillRoundedRectangle(ByVal g As Graphics, ByVal b As Brush, ByVal r As RectangleF, ByVal radius As PointF)
        Using p As GraphicsPath = CreatePath(r, radius)
            g.FillPath(b, p)
        End Using
    End Sub

    Public Shared Sub DrawRoundedRectangle(ByVal g As Graphics, ByVal p As Pen, ByVal r As RectangleF, ByVal radius As PointF)
        Using gp As GraphicsPath = CreatePath(r, radius)
            g.DrawPath(p, gp)
        End Using
    End Sub

End Class
