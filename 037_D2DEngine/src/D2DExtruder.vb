Imports System.Runtime.InteropServices
Imports GraphicsEngine

''' <summary>
''' Turns a flat Direct2D geometry into a solid: the tessellated shape as front face at z = 0 and
''' back face at z = height, joined by side walls along its outline. Coordinates stay in the
''' geometry's space (y down); triangles are wound to face outward once y is flipped up.
''' </summary>
Public Class D2DExtruder

    Private Const FlatteningTolerance As Single = 0.25F

    Public Shared Function ExtrudeGeometry(ByVal f As ID2D1Factory1, ByVal g As ID2D1Geometry, ByVal height As Single) As GraphicsVertex()
        Dim result As New List(Of GraphicsVertex)

        Dim faces As New TessellationSink
        Marshal.ThrowExceptionForHR(g.Tessellate(IntPtr.Zero, FlatteningTolerance, faces))
        For Each t As D2D1_TRIANGLE In faces.Triangles
            AddTriangle(result, V(t.point1, 0), V(t.point2, 0), V(t.point3, 0), New GraphicsVector(0, 0, -1))
            AddTriangle(result, V(t.point1, height), V(t.point2, height), V(t.point3, height), New GraphicsVector(0, 0, 1))
        Next

        ' Outline gives non-overlapping figures that all keep the filled area on the same side.
        ' The largest figure is an outer edge, so its turning direction tells which side that is.
        Dim outline As New OutlineSink
        Marshal.ThrowExceptionForHR(g.Outline(IntPtr.Zero, FlatteningTolerance, outline))
        Dim largest As Single = 0
        Dim sign As Single = 1
        For Each fig As List(Of D2D1_POINT_2F) In outline.Figures
            Dim a As Single = SignedArea(fig)
            If Math.Abs(a) > largest Then
                largest = Math.Abs(a)
                sign = Math.Sign(a)
            End If
        Next

        For Each fig As List(Of D2D1_POINT_2F) In outline.Figures
            For i As Integer = 0 To fig.Count - 1
                Dim p0 As D2D1_POINT_2F = fig(i)
                Dim p1 As D2D1_POINT_2F = fig((i + 1) Mod fig.Count)
                Dim dx As Single = p1.x - p0.x
                Dim dy As Single = p1.y - p0.y
                Dim l As Single = CSng(Math.Sqrt(dx * dx + dy * dy))
                If l > 0 Then
                    ' With y down a positive area turns clockwise, so the filled side lies to the
                    ' right of each edge and the outward normal points to its left.
                    Dim n As New GraphicsVector(dy / l * sign, -dx / l * sign, 0)
                    AddTriangle(result, V(p0, 0), V(p1, 0), V(p1, height), n)
                    AddTriangle(result, V(p0, 0), V(p1, height), V(p0, height), n)
                End If
            Next
        Next
        Return result.ToArray
    End Function

    Private Shared Function V(ByVal p As D2D1_POINT_2F, ByVal z As Single) As GraphicsVector
        Return New GraphicsVector(p.x, p.y, z)
    End Function

    ''' <summary>
    ''' Shoelace formula with y down: positive when the figure turns clockwise on screen.
    ''' </summary>
    Private Shared Function SignedArea(ByVal fig As List(Of D2D1_POINT_2F)) As Single
        Dim a As Single = 0
        For i As Integer = 0 To fig.Count - 1
            Dim p0 As D2D1_POINT_2F = fig(i)
            Dim p1 As D2D1_POINT_2F = fig((i + 1) Mod fig.Count)
            a += p0.x * p1.y - p1.x * p0.y
        Next
        Return a / 2
    End Function

    ''' <summary>
    ''' Adds the triangle so that, with y flipped up, it is clockwise seen from the side n points
    ''' to, which is the front face for Direct3D.
    ''' </summary>
    Private Shared Sub AddTriangle(ByVal l As List(Of GraphicsVertex), ByVal a As GraphicsVector, ByVal b As GraphicsVector, ByVal c As GraphicsVector, ByVal n As GraphicsVector)
        Dim ux As Single = b.X - a.X, uy As Single = a.Y - b.Y, uz As Single = b.Z - a.Z
        Dim wx As Single = c.X - a.X, wy As Single = a.Y - c.Y, wz As Single = c.Z - a.Z
        Dim d As Single = (uy * wz - uz * wy) * n.X + (uz * wx - ux * wz) * -n.Y + (ux * wy - uy * wx) * n.Z
        If d < 0 Then
            Dim t As GraphicsVector = b
            b = c
            c = t
        End If
        l.Add(New GraphicsVertex With {.Position = a, .Normal = n})
        l.Add(New GraphicsVertex With {.Position = b, .Normal = n})
        l.Add(New GraphicsVertex With {.Position = c, .Normal = n})
    End Sub

    <ComVisible(True)>
    Private Class TessellationSink
        Implements ID2D1TessellationSink

        Public ReadOnly Triangles As New List(Of D2D1_TRIANGLE)

        Public Sub AddTriangles(ByVal t() As D2D1_TRIANGLE, ByVal count As UInteger) Implements ID2D1TessellationSink.AddTriangles
            For i As Integer = 0 To CInt(count) - 1
                Triangles.Add(t(i))
            Next
        End Sub

        Public Function Close() As Integer Implements ID2D1TessellationSink.Close
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' Collects figures as closed point lists; Bezier segments are cut into straight pieces.
    ''' </summary>
    <ComVisible(True)>
    Private Class OutlineSink
        Implements ID2D1SimplifiedGeometrySink

        Private Const BezierSteps As Integer = 8
        Public ReadOnly Figures As New List(Of List(Of D2D1_POINT_2F))
        Private m_Figure As List(Of D2D1_POINT_2F)

        Public Sub SetFillMode(ByVal fillMode As D2D1_FILL_MODE) Implements ID2D1SimplifiedGeometrySink.SetFillMode
        End Sub

        Public Sub SetSegmentFlags(ByVal vertexFlags As D2D1_PATH_SEGMENT) Implements ID2D1SimplifiedGeometrySink.SetSegmentFlags
        End Sub

        Public Sub BeginFigure(ByVal startPoint As D2D1_POINT_2F, ByVal figureBegin As D2D1_FIGURE_BEGIN) Implements ID2D1SimplifiedGeometrySink.BeginFigure
            m_Figure = New List(Of D2D1_POINT_2F) From {startPoint}
        End Sub

        Public Sub AddLines(ByVal points() As D2D1_POINT_2F, ByVal pointsCount As UInteger) Implements ID2D1SimplifiedGeometrySink.AddLines
            For i As Integer = 0 To CInt(pointsCount) - 1
                m_Figure.Add(points(i))
            Next
        End Sub

        Public Sub AddBeziers(ByVal beziers() As D2D1_BEZIER_SEGMENT, ByVal beziersCount As UInteger) Implements ID2D1SimplifiedGeometrySink.AddBeziers
            For i As Integer = 0 To CInt(beziersCount) - 1
                Dim p0 As D2D1_POINT_2F = m_Figure(m_Figure.Count - 1)
                Dim b As D2D1_BEZIER_SEGMENT = beziers(i)
                For s As Integer = 1 To BezierSteps
                    Dim t As Single = CSng(s / BezierSteps), u As Single = 1 - t
                    Dim p As D2D1_POINT_2F
                    p.x = u * u * u * p0.x + 3 * u * u * t * b.point1.x + 3 * u * t * t * b.point2.x + t * t * t * b.point3.x
                    p.y = u * u * u * p0.y + 3 * u * u * t * b.point1.y + 3 * u * t * t * b.point2.y + t * t * t * b.point3.y
                    m_Figure.Add(p)
                Next
            Next
        End Sub

        ''' <summary>
        ''' A closing point equal to the start is dropped, since every figure is treated as closed.
        ''' </summary>
        Public Sub EndFigure(ByVal figureEnd As D2D1_FIGURE_END) Implements ID2D1SimplifiedGeometrySink.EndFigure
            If m_Figure.Count > 1 AndAlso m_Figure(0).x = m_Figure(m_Figure.Count - 1).x AndAlso m_Figure(0).y = m_Figure(m_Figure.Count - 1).y Then
                m_Figure.RemoveAt(m_Figure.Count - 1)
            End If
            If m_Figure.Count > 2 Then Figures.Add(m_Figure)
            m_Figure = Nothing
        End Sub

        Public Function Close() As Integer Implements ID2D1SimplifiedGeometrySink.Close
            Return 0
        End Function
    End Class

End Class
