' Captures a single window through a DWM shared surface. Capture returns the surface handle and
' its size rather than pixel memory. It refreshes the handle on the first call and then on every
' 16th call. Update asks DwmGetDxSharedSurface for the window's surface and, only when the handle
' changed, measures it with GetHandleSize, which opens the handle on a temporary Direct3D 11
' device. The requested rectangle is ignored and no stride is set.
Imports System.Runtime.InteropServices
Public Class DWMCapture
    Inherits DesktopCaptureBase

    Public Overrides Function Capture(ByRef d As DesktopCaptureData, r As Rectangle) As DesktopCaptureResult

        ' After an update the count is reset to 0, and the following calls raise it to 15 before
        ' the next refresh, so one refresh happens per 16 calls; while no handle is known, every
        ' call retries.
        If m_LastSurface = IntPtr.Zero Or m_Count >= 15 Then
            Update()
            m_Count = 0
        Else
            m_Count += 1
        End If

        ' The integer width is used as a Boolean, so a zero width from a failed measurement is
        ' reported as Error until a new handle measures successfully.
        If m_Size.Width Then
            d.Data = m_LastSurface
            d.Size = m_Size
            Return DesktopCaptureResult.Completed
        End If

        Return DesktopCaptureResult.Error
    End Function


    Public Sub New(d As DWMDisplay, s As DesktopSettingsBase)
        MyBase.New(d, s)
        m_Display = d
    End Sub

    Private m_Size As Size
    Private m_LastSurface As IntPtr
    Private m_Count As Int32 = 0

    ''' <summary>
    ''' Returns an empty Size when device creation, opening the handle as an IDXGISurface or reading
    ''' its description fails, because the function then ends without a Return; the Finally blocks
    ''' release the surface and the device on every path.
    ''' </summary>
    Private Function GetHandleSize(handle As IntPtr) As Size

        Dim device As ID3D11Device = Nothing
        Dim driverType As D3D_DRIVER_TYPE = D3D_DRIVER_TYPE.D3D_DRIVER_TYPE_HARDWARE
        Dim software As IntPtr = IntPtr.Zero
        Dim flags As Int32 = 0
        Dim layers As IntPtr = IntPtr.Zero
        Dim featureLevels As Int32 = 0
        Dim flags2 As Int32 = 7
        Dim feature As IntPtr = IntPtr.Zero
        Dim ret As Int32 = D3D11Unmanaged.D3D11CreateDevice(Nothing, driverType, software, flags, layers, featureLevels, flags2, device, feature, Nothing)

        If ret = 0 Then
            Try
                Dim surface As IDXGISurface = Nothing

                ret = device.OpenSharedResource(handle, GetType(IDXGISurface).GUID, surface)
                If ret = 0 Then
                    Try
                        Dim dsdc As New DXGI_SURFACE_DESC
                        If surface.GetDesc(dsdc) = 0 Then
                            Return New Size(dsdc.Width, dsdc.Height)
                        End If

                    Finally
                        Marshal.ReleaseComObject(surface)
                    End Try
                End If

            Finally
                Marshal.ReleaseComObject(device)
            End Try
        End If
    End Function

    Private Function Update() As Boolean
        Dim dx11 As DWMDisplay = m_Display
        ' The window's UniqueID is passed to DwmGetDxSharedSurface as its window handle.
        Dim pHandle As IntPtr = dx11.Window.UniqueID
        Dim rett As Int32
        Dim pAdapterLuid As Int64
        Dim fmtWindow As Int32
        Dim presentFlags As Int32
        Dim win32UpdateID As IntPtr
        Dim h As IntPtr
        rett = DwmGetDxSharedSurface(pHandle, h, pAdapterLuid, fmtWindow, presentFlags, win32UpdateID)
        ' Non-negative results count as success; a failed call keeps the previous handle and size.
        If rett >= 0 Then
            If h <> m_LastSurface Then
                m_Size = GetHandleSize(h)
                m_LastSurface = h
                Return True
            End If
        End If

        Return False
    End Function

    <DllImport("user32.dll")>
    Private Shared Function DwmGetDxSharedSurface(
                                                 hwnd As IntPtr,
                                                 ByRef phSurface As IntPtr,
                                                 ByRef pAdapterLuid As Int64,
                                                 ByRef pFmtWindow As Int32,
                                                 ByRef pPresentFlags As Int32,
                                                 pWin32UpdateId As IntPtr) As Int32
    End Function

End Class
