' Builds a SlimDX world matrix from transform properties and projects it to screen space.
' CreateMatrix applies, in row-vector order, the owner scale, then a scale about a point derived
' from CenterOffset, then a yaw/pitch/roll rotation wrapped between translations by an origin
' derived from RotateOrigin, and finally the pan translation. The constructor caches that full
' matrix. ProjectRectangle and ProjectPolygon rebuild a matrix with unit owner scale and a zero Z
' rotation origin and pass it to D3D11Helper.ProjectPolygonTopLeft.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Imports System.Drawing
Imports System.Runtime.InteropServices
Public Class D3D11Transform
    Inherits GraphicsEngine.GraphicsTransformResource

    Private m_Matrix As SlimDX.Matrix = SlimDX.Matrix.Identity
    Private m_Properties As GraphicsEngine.GraphicsTransformProperties

    Friend ReadOnly Property Matrix As SlimDX.Matrix
        Get
            Return m_Matrix
        End Get
    End Property

    Public Sub New(props As GraphicsEngine.GraphicsTransformProperties)


        m_Properties = props

        m_Matrix = CreateMatrix(props)


    End Sub

    Private Function CreateMatrix(props As GraphicsEngine.GraphicsTransformProperties)

        Dim rot As GraphicsEngine.GraphicsVector = props.Scale
        Dim owner As GraphicsEngine.GraphicsVector = props.OwnerScale

        Dim own As SlimDX.Matrix = SlimDX.Matrix.Scaling(owner.X, owner.Y, owner.Z)

        ' CenterOffset is doubled and its Y flipped; for example, CenterOffset (0.5, 0.5, 0) with
        ' OwnerScale 1 gives kp (1, -1, 0) and a scaling centre km of (-1, 1, 0).
        Dim kp As Vector3 = New SlimDX.Vector3(props.CenterOffset.X * 2, -(props.CenterOffset.Y * 2), (props.CenterOffset.Z * 2))
        Dim km As SlimDX.Vector3 = New SlimDX.Vector3((-(kp.X) * owner.X), (-(kp.Y) * owner.Y), (-(kp.Z) * owner.Z))
        Dim kv As SlimDX.Vector3 = New SlimDX.Vector3(rot.X, rot.Y, rot.Z)

        ' SlimDX multiplies row vectors, so the owner scaling is applied first and the Scale
        ' vector held in rot second.
        Dim m As SlimDX.Matrix = SlimDX.Matrix.Multiply(own, SlimDX.Matrix.Transformation(km, New Quaternion, kv, New Vector3, New Quaternion, New Vector3))

        Dim origin As GraphicsEngine.GraphicsVector = props.RotateOrigin
        Dim derot As GraphicsEngine.GraphicsVector = props.Rotate
        origin.X += kp.X
        origin.Y += kp.Y
        origin.Z += kp.Z
        ' The rotation origin is shifted by kp and then scaled by both Scale and OwnerScale, so it
        ' moves with the scaled geometry.
        Dim v As Vector3 = New Vector3(origin.X * rot.X * owner.X, origin.Y * rot.Y * owner.Y, origin.Z * rot.Z * owner.Z)

        Dim one, two, three As SlimDX.Matrix

        one = SlimDX.Matrix.Translation(v)
        two = SlimDX.Matrix.Translation(-v)
        ' Rotate.X, Y and Z feed yaw, pitch and roll in that order, applied between the
        ' translation by v and the translation by -v.
        three = SlimDX.Matrix.Multiply(SlimDX.Matrix.Multiply(one, SlimDX.Matrix.RotationYawPitchRoll(derot.X, derot.Y, derot.Z)), two)

        Dim result As SlimDX.Matrix = SlimDX.Matrix.Multiply(m, three)
        Dim pan As GraphicsEngine.GraphicsVector = props.Pan
        Return SlimDX.Matrix.Multiply(result, SlimDX.Matrix.Translation(pan.X, pan.Y, pan.Z))

    End Function

    Public Overrides Function ProjectRectangle(vp As GraphicsEngine.GraphicsSize, sz As GraphicsEngine.GraphicsSize) As GraphicsEngine.GraphicsRectangleF

        Dim props As GraphicsEngine.GraphicsTransformProperties = m_Properties
        props.OwnerScale = New GraphicsEngine.GraphicsVector(1.0F, 1.0F, 1.0F)
        props.RotateOrigin.Z = 0

        Dim pr() As PointF = D3D11Helper.ProjectPolygonTopLeft(vp, sz, CreateMatrix(props))

        ' The rectangle bounds every projected point; for example, (10,20), (50,5) and (40,60)
        ' give X 10, Y 5, Width 40 and Height 55.
        Dim rec As New GraphicsEngine.GraphicsRectangleF

        rec.X = Me.Min(pr, False)
        rec.Y = Me.Min(pr, True)

        rec.Width = Me.Max(pr, False) - rec.X
        rec.Height = Me.Max(pr, True) - rec.Y

        Return rec

    End Function

    Public Function ProjectPolygon(vp As GraphicsEngine.GraphicsSize, sz As GraphicsEngine.GraphicsSize) As PointF()

        Dim p As GraphicsEngine.GraphicsTransformProperties = m_Properties
        p.OwnerScale = New GraphicsEngine.GraphicsVector(1.0F, 1.0F, 1.0F)
        p.RotateOrigin.Z = 0

        Return D3D11Helper.ProjectPolygonTopLeft(vp, sz, CreateMatrix(p))

    End Function

    Private Function Min(p() As PointF, y As Boolean) As Single

        ' Seeds the search from p(0), so the array must hold at least one point; passing True
        ' selects the Y coordinate.
        Dim lowest As Single = p(0).X
        If y Then lowest = p(0).Y
        For Each pp As PointF In p
            If y Then
                If pp.Y < lowest Then lowest = pp.Y
            Else
                If pp.X < lowest Then lowest = pp.X
            End If
        Next

        Return lowest

    End Function

    Private Function Max(p() As PointF, y As Boolean) As Single

        Dim highest As Single = p(0).X
        If y Then highest = p(0).Y
        For Each pp As PointF In p
            If y Then
                If pp.Y > highest Then highest = pp.Y
            Else
                If pp.X > highest Then highest = pp.X
            End If
        Next

        Return highest

    End Function

End Class
