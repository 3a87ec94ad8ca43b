''' <summary>
''' Presents one desktop window as a display: rectangle, name and unique ID all come from the
''' wrapped DesktopWindow, and Window exposes that window so DWMCapture can take its handle from
''' UniqueID.
''' </summary>
Public Class DWMDisplay
    Inherits DesktopDisplay
    Private m_Window As DesktopWindow
    Public Overrides Function GetRectangle() As Rectangle
        Return m_Window.GetRectangle
    End Function

    Public Sub New(displayIndex As Int32, w As DesktopWindow)
        MyBase.New(displayIndex)
        m_Window = w
    End Sub
    Public Overrides ReadOnly Property Name As String
        Get
            Return m_Window.Name
        End Get
    End Property

    Public ReadOnly Property Window As DesktopWindow
        Get
            Return m_Window
        End Get
    End Property

    Public Overrides ReadOnly Property UniqueID As Int64
        Get
            Return m_Window.UniqueID
        End Get
    End Property


End Class
