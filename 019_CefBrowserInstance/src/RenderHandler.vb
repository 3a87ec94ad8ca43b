''' <summary>
''' Gives the browser its view size and passes each paint on as RenderPaint. The popup state is
''' kept for the paint that lays the popup over the view.
''' </summary>
Public Class RenderHandler
    Implements IRenderHandler

    Public Event RenderPaint(sender As Object, e As RenderPaintEventArgs)

    Private m_Size As Size
    Private m_PopupVisible As Boolean
    Private m_PopupRect As Rect

    Public Sub New(size As Size)
        m_Size = size
    End Sub

    Public ReadOnly Property PopupVisible As Boolean
        Get
            Return m_PopupVisible
        End Get
    End Property

    Public ReadOnly Property PopupRect As Rect
        Get
            Return m_PopupRect
        End Get
    End Property

    Public Function GetViewRect() As Rect Implements IRenderHandler.GetViewRect
        Return New Rect(0, 0, m_Size.Width, m_Size.Height)
    End Function

    Public Sub OnPaint(type As PaintElementType, dirtyRect As Rect, buffer As IntPtr, width As Integer, height As Integer) Implements IRenderHandler.OnPaint
        Dim e As New RenderPaintEventArgs
        e.type = type
        e.dirtyRect = dirtyRect
        e.buffer = buffer
        e.width = width
        e.height = height
        RaiseEvent RenderPaint(Me, e)
    End Sub

    Public Sub OnPopupShow(show As Boolean) Implements IRenderHandler.OnPopupShow
        m_PopupVisible = show
    End Sub

    Public Sub OnPopupSize(rect As Rect) Implements IRenderHandler.OnPopupSize
        m_PopupRect = rect
    End Sub

End Class

''' <summary>
''' buffer holds width x height pixels at 4 bytes each and is valid only during the event.
''' </summary>
Public Class RenderPaintEventArgs
    Inherits EventArgs
    Public type As PaintElementType
    Public dirtyRect As Rect
    Public buffer As IntPtr
    Public width As Integer
    Public height As Integer
End Class
