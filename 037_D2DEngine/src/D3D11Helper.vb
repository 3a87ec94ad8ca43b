' Builds a fixed perspective camera and uses it to map points on a flat plane into viewport
' pixels. Project combines a caller's matrix with the view and projection matrices from the other
' helpers. ProjectPolygonTopLeft runs the four corners of a centred rectangle through Project.
Imports SlimDX

Public Class D3D11Helper

    Public Shared Function CreateViewMatrix(distance As Single) As SlimDX.Matrix
        Return Matrix.LookAtLH(New Vector3(0, 0, distance), New Vector3(0, 0, 0), New Vector3(0, 1, 0))
    End Function
    ''' <summary>
    ''' With the π/4 field of view used here, tan(π/8) ≈ 0.414, giving about -2.414: the distance at
    ''' which the z=0 plane's vertical span of [-1, 1] exactly fills the view.
    ''' </summary>
    Public Shared Function CreateProjectionDistance(ByVal degrees As Single) As Single
        Return -(1 / Math.Tan(degrees / 2))
    End Function
    Public Shared Function CreateProjectionDegrees(ByVal ar As Single) As Single
        Return 0.7853982F
    End Function


    Public Shared Function CreateProjectionMatrix(ByVal ar As Single, degrees As Single) As Matrix
        Return Matrix.PerspectiveFovLH(degrees, ar, 0.01F, 800.0F)

    End Function

    ''' <summary>
    ''' Corners lie in the z=0 plane, where the viewport height covers [-1, 1] and the width covers
    ''' [-ar, ar]. For example, vp 1920x1080 and sz 960x540 give lx ≈ 0.889 and ty = 0.5.
    ''' Subtracting (vp - sz)/2 makes the results relative to the top-left of an sz rectangle
    ''' centred in the viewport.
    ''' </summary>
    Public Shared Function ProjectPolygonTopLeft(ByVal vp As GraphicsEngine.GraphicsSize, ByVal sz As GraphicsEngine.GraphicsSize, ByVal mtx As Matrix) As System.Drawing.PointF()
        Dim ar As Single = vp.Width / vp.Height
        Dim v(3) As System.Drawing.PointF
        Dim lx = sz.Width / (vp.Width) * ar
        Dim ty = sz.Height / vp.Height
        v(0) = New Drawing.PointF(-lx, ty)
        v(1) = New Drawing.PointF(lx, ty)
        v(2) = New Drawing.PointF(lx, -ty)
        v(3) = New Drawing.PointF(-lx, -ty)
        Dim p(3) As System.Drawing.PointF
        For i = 0 To 3
            Dim vc = Project(vp, New Vector3(v(i).X, v(i).Y, 0), mtx)
            vc.X -= (vp.Width / 2 - sz.Width / 2)
            vc.Y -= (vp.Height / 2 - sz.Height / 2)
            p(i).X = vc.X
            p(i).Y = vc.Y
        Next
        Return p
    End Function

    ''' <summary>
    ''' mtx is applied before the view and projection, and the 0.01 to 800 depth range matches
    ''' CreateProjectionMatrix.
    ''' </summary>
    Public Shared Function Project(ByVal vp As GraphicsEngine.GraphicsSize, ByVal v As Vector3, mtx As Matrix) As Vector3
        Dim ar = vp.Width / vp.Height
        Dim p = CreateProjectionDegrees(ar)
        Dim dist = CreateProjectionDistance(p)
        Dim pm = CreateProjectionMatrix(ar, p)
        Dim tm = CreateViewMatrix(dist)
        mtx = Matrix.Multiply(Matrix.Multiply(mtx, tm), pm)
        v = Vector3.Project(v, 0, 0, vp.Width, vp.Height, 0.01F, 800.0F, mtx)
        Return v

    End Function


End Class
