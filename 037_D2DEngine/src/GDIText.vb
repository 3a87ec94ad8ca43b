Imports GraphicsEngine

''' <summary>
''' Text resource for the GDI back end; GDIContext.DrawText does the drawing.
''' </summary>
Public Class GDIText

    Inherits GraphicsText

    Private m_Dimensions As GraphicsVector2

    Public Sub New(ByVal props As GraphicsTextProperties)
        MyBase.New(props)
    End Sub

    Public Overrides Function GetDimensions() As GraphicsVector2
        Return m_Dimensions
    End Function

End Class
