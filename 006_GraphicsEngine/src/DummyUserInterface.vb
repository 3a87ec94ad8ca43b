''' <summary>
''' Ignores cursor and clipboard changes and always returns an empty clipboard, whatever was set.
''' </summary>
Public Class DummyUserInterface
    Inherits GraphicsUserInterface

    Public Overrides Sub SetCursor(c As GraphicsCursor)
    End Sub

    Public Overrides Sub SetClipboard(value As String)
    End Sub

    Public Overrides Function GetClipboard() As String
        Return ""
    End Function
End Class
