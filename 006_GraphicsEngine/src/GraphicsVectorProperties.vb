''' <summary>
''' Exposes the X, Y and Z components of a vector-valued parent property as separate float
''' properties, so a path such as Position.X can target one component. Components start at zero
''' rather than at the parent's values.
''' </summary>
<GraphicsXMLAttribute("Vector", True)> _
Public Class GraphicsVectorProperties
    Inherits GraphicsProperties

    Private m_Property As GraphicsProperty

    Public Const X_PROPERTY As String = "X"
    Public Const Y_PROPERTY As String = "Y"
    Public Const Z_PROPERTY As String = "Z"

    Public Sub New(ByVal parent As GraphicsProperty)
        m_Property = parent

        AddProperty(X_PROPERTY, 0F)
        AddProperty(Y_PROPERTY, 0F)
        AddProperty(Z_PROPERTY, 0F)
    End Sub

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' Changes without a source are not pushed into the parent vector.
        If e.Source IsNot Nothing Then
            ' Reads the parent's current vector, so the two components not being changed keep the
            ' parent's values.
            Dim v As GraphicsVector = CType(m_Property.Value, GraphicsVector)

            Select Case e.Property.Name
                Case X_PROPERTY
                    v.X = CType(e.Property.Value, Single)
                Case Y_PROPERTY
                    v.Y = CType(e.Property.Value, Single)
                Case Z_PROPERTY
                    v.Z = CType(e.Property.Value, Single)
            End Select

            m_Property.SetValue(v, e.Source, False)
        End If
    End Sub
End Class
