''' <summary>
''' Platform capture provider that lists displays and windows and makes a capture object per
''' display; the shared Create leaves the platform choice to HAL.CreateProvider.
''' </summary>
Public MustInherit Class DesktopProviderBase

    Public MustOverride Function GetDisplays() As DesktopDisplay()
    Public MustOverride Function GetWindows() As DesktopWindow()
    Public MustOverride Function Create(ByVal d As DesktopDisplay,
                                        ByVal s As DesktopSettingsBase) As DesktopCaptureBase

    Protected Sub New()
    End Sub

    Public Shared Function Create(ByVal gpu As Boolean, ByVal accelerated As Boolean) As DesktopProviderBase
        Return HAL.CreateProvider(gpu, accelerated)
    End Function

End Class
