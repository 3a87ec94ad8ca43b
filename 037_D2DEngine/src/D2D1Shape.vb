''' <summary>
''' Holds the Direct2D path geometry behind an engine shape resource and exposes it through
''' Geometry. Disposal releases the geometry's COM reference and then the base resource.
''' </summary>
Public Class D2D1Shape
    Inherits GraphicsEngine.GraphicsShapeResource

#Region "Variables"
    Private m_Geometry As ID2D1PathGeometry
#End Region

#Region "Constructor"
    Public Sub New(ByVal p As GraphicsEngine.GraphicsShapeProperties, ByVal g As ID2D1PathGeometry)
        MyBase.New(p)
        m_Geometry = g
    End Sub

#End Region

#Region "Properties"
    Public ReadOnly Property Geometry As ID2D1PathGeometry
        Get
            Return m_Geometry
        End Get
    End Property
#End Region

#Region "Methods"
    Protected Overrides Sub DisposeInternal()
        If m_Geometry IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_Geometry)
        End If
        m_Geometry = Nothing
        MyBase.DisposeInternal()
    End Sub
#End Region
End Class
