''' <summary>
''' Lists one GDIDisplay per rectangle from GDIHelper.GetDisplays, indexed by position, with none
''' when that returns Nothing, and captures every display with GDICapture.
''' </summary>
Public Class GDICaptureProvider
    Inherits Win32ProviderBase
    Public Sub New()
        Dim rs() = GDIHelper.GetDisplays()
        If rs IsNot Nothing Then
            For n As Int32 = 0 To rs.Length - 1
                Dim gd As New GDIDisplay(n, rs(n))
                m_Displays.Add(gd)
            Next
        End If
    End Sub
    Public Overrides Function Create(d As DesktopDisplay, s As DesktopSettingsBase) As DesktopCaptureBase
        Return New GDICapture(d, s)
    End Function
End Class
