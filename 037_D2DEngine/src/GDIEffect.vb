' Effect resource that passes its input straight through: GetOutput returns whichever surface
' SetInput last received, whatever index came with it.
Imports GraphicsEngine

Public Class GDIEffect

    Inherits GraphicsEffectResource

    Private m_Input As GraphicsEffectSurface

    Public Sub New(ByVal props As GraphicsEffectProperties)
        MyBase.New(props)
    End Sub

    Public Overrides Function GetOutput() As GraphicsEffectSurface
        Return m_Input
    End Function

    Public Overrides Sub SetInput(ByVal index As Integer, ByVal src As GraphicsEffectSurface)
        m_Input = src
    End Sub

End Class
