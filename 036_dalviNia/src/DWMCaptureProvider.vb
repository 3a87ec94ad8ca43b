''' <summary>
''' Offers one DWMDisplay per window from GDIHelper.GetWindows, indexed by list position from zero,
''' and creates a DWMCapture for a display; GetWindows returns Nothing, so windows appear only as
''' displays.
''' </summary>
Public Class DWMCaptureProvider
    Inherits DesktopProviderBase

    Public Sub New()
    End Sub


    Public Overrides Function Create(d As DesktopDisplay, s As DesktopSettingsBase) As DesktopCaptureBase
        Return New DWMCapture(d, s)
    End Function

    Public Overrides Function GetDisplays() As DesktopDisplay()
        Dim windows() = GDIHelper.GetWindows()
        Dim gdList As New List(Of DWMDisplay)
        For Each w In windows
            Dim gd = New DWMDisplay(gdList.Count, w)
            gdList.Add(gd)
        Next
        Return gdList.ToArray()
    End Function

    Public Overrides Function GetWindows() As DesktopWindow()
        Return Nothing
    End Function
End Class
