''' <summary>
''' Event data for graphics-object UI events: one constructor sets TheObject, the other SrcObjects;
''' DestObject and NewName stay unset until assigned.
''' </summary>
Public Class UIObjectEventArgs

    Inherits EventArgs

    Public TheObject As GraphicsEngine.GraphicsObject
    Public SrcObjects() As GraphicsEngine.GraphicsObject
    Public DestObject As GraphicsEngine.GraphicsObject
    Public NewName As String

    Public Sub New(ByVal obj As GraphicsEngine.GraphicsObject)
        Me.TheObject = obj
    End Sub

    Public Sub New(ByVal objs() As GraphicsEngine.GraphicsObject)
        Me.SrcObjects = objs
    End Sub

End Class
