Imports System.Windows.Forms
Imports GraphicsEngine

''' <summary>
''' Base of the devices that run in a WinForms program. It supplies the user interface the editor
''' uses for cursors and the clipboard.
''' </summary>
Public MustInherit Class Win32Device
    Inherits GraphicsDevice

    Private m_UserInterface As Win32UserInterface

    Public Sub New(ByVal fps As GraphicsRational)
        MyBase.New(fps)
        m_UserInterface = New Win32UserInterface
        AddDisp(m_UserInterface)
    End Sub

    Public Overrides Function GetUserInterface() As GraphicsUserInterface
        Return m_UserInterface
    End Function

End Class

''' <summary>
''' Cursor and clipboard through WinForms. The clipboard calls need an STA thread, as the UI
''' thread of a WinForms program is.
''' </summary>
Public Class Win32UserInterface
    Inherits GraphicsUserInterface

    Public Overrides Sub SetCursor(ByVal c As GraphicsCursor)
        Select Case c
            Case GraphicsCursor.SizeNWSE
                Cursor.Current = Cursors.SizeNWSE
            Case GraphicsCursor.SizeNESW
                Cursor.Current = Cursors.SizeNESW
            Case GraphicsCursor.SizeNS
                Cursor.Current = Cursors.SizeNS
            Case GraphicsCursor.SizeWE
                Cursor.Current = Cursors.SizeWE
            Case Else
                Cursor.Current = Cursors.Default
        End Select
    End Sub

    Public Overrides Function GetClipboard() As String
        Return Clipboard.GetText()
    End Function

    Public Overrides Sub SetClipboard(ByVal value As String)
        Clipboard.SetText(value)
    End Sub

End Class
