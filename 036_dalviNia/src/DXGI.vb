' Wraps DXGI outputs as displays. DXGIDisplay holds an output and the adapter it belongs to; the
' provider fills both after construction, and the capture creates its device on that adapter.
' Rotation and GetRectangle query the output description anew on each call, and DXGIUnmanaged
' imports the factory creation functions.
Imports System.Runtime.InteropServices
Public Class DXGIException
    Inherits Exception
    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class DXGIDisplay
    Inherits DesktopDisplay
    ''' <summary>
    ''' Output and Adapter must be set before Rotation or GetRectangle is called, since both use
    ''' Output directly.
    ''' </summary>
    Public Output As IDXGIOutput1
    Public Adapter As IDXGIAdapter1
    Public Sub New(displayIndex As Int32)
        MyBase.New(displayIndex)
    End Sub

    ''' <summary>
    ''' Maps the output rotation to degrees; identity, unspecified or a failed GetDesc all give 0.
    ''' </summary>
    Public Function Rotation() As Int32
        Dim dd As New DXGI_OUTPUT_DESC
        Dim ret As Int32 = Output.GetDesc(dd)
        If ret = 0 Then
            Select Case dd.Rotation
                Case DXGI_MODE_ROTATION.DXGI_MODE_ROTATION_ROTATE180
                    Return 180
                Case DXGI_MODE_ROTATION.DXGI_MODE_ROTATION_ROTATE270
                    Return 270
                Case DXGI_MODE_ROTATION.DXGI_MODE_ROTATION_ROTATE90
                    Return 90
            End Select
        End If
        Return 0
    End Function

    Public Overrides Function GetRectangle() As Rectangle
        Dim dm As New DXGI_OUTPUT_DESC
        Dim ret As Int32 = Output.GetDesc(dm)
        If ret = 0 Then
            ' Turns edges into origin plus size, e.g. left 1920 and right 3840 give X 1920 and
            ' width 1920, and then scales the result with Win32ScaleHelper.
            Dim rd As New Rectangle(dm.DesktopCoordinates.left, dm.DesktopCoordinates.top, dm.DesktopCoordinates.right - dm.DesktopCoordinates.left, dm.DesktopCoordinates.bottom - dm.DesktopCoordinates.top)
            Return Win32ScaleHelper.Scale(rd)
        End If
        ' Nothing for a Rectangle structure is Rectangle.Empty.
        Return Nothing
    End Function

End Class

Public Class DXGIUnmanaged

    <DllImport("DXGI.dll")>
    Public Shared Function CreateDXGIFactory(ByRef riid As Guid,
                             ByRef ppFactory As IDXGIFactory) As Int32
    End Function


    <DllImport("DXGI.dll")>
    Public Shared Function CreateDXGIFactory1(ByRef riid As Guid,
                             ByRef ppFactory As IDXGIFactory1) As Int32
    End Function
End Class
