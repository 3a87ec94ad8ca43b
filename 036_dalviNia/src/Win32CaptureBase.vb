Public MustInherit Class Win32CaptureBase
    Inherits DesktopCaptureBase

    Public Sub New(d As DesktopDisplay, s As DesktopSettingsBase)
        MyBase.New(d, s)
    End Sub

End Class

''' <summary>
''' The constructor of each subclass fills m_Displays. Windows are listed afresh on every call.
''' </summary>
Public MustInherit Class Win32ProviderBase
    Inherits DesktopProviderBase

    Protected m_Displays As New List(Of DesktopDisplay)

    Public Overrides Function GetDisplays() As DesktopDisplay()
        Return m_Displays.ToArray
    End Function

    Public Overrides Function GetWindows() As DesktopWindow()
        Return GDIHelper.GetWindows()
    End Function

End Class
