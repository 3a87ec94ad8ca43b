Imports System.Windows.Forms

''' <summary>
''' A GraphicsWindow over the handle of a WinForms control. The owner calls UpdateClientSize after
''' the control is resized, so that swap chains follow the new size.
''' </summary>
Public Class HwndWindow
    Inherits GraphicsEngine.GraphicsWindow

    Private m_Handle As IntPtr

    Public Sub New(ByVal h As IntPtr)
        m_Handle = h
        m_Size = GetClientSize()
    End Sub

    Public ReadOnly Property Handle As IntPtr
        Get
            Return m_Handle
        End Get
    End Property

    Private Function GetClientSize() As GraphicsEngine.GraphicsSize
        Dim c As Control = Control.FromHandle(m_Handle)
        If c Is Nothing Then Return GraphicsEngine.GraphicsSize.Empty
        Return New GraphicsEngine.GraphicsSize(c.ClientSize.Width, c.ClientSize.Height)
    End Function

    ''' <summary>
    ''' Raises ClientSizeChanged only when the size really changed.
    ''' </summary>
    Public Sub UpdateClientSize()
        Dim sz As GraphicsEngine.GraphicsSize = GetClientSize()
        If sz <> m_Size Then
            m_Size = sz
            OnClientSizeChanged()
        End If
    End Sub

End Class
