' Builds the display list at construction. A DXGI factory enumerates every adapter and each of its
' outputs, and every output whose description can be read takes the next index. Only outputs that
' pass TestDXGI are kept as DXGIDisplays. Displays from a GDI provider whose names match none of
' those are then added, and the list is sorted by index. If the factory cannot be created, nothing
' is added. Create uses DXGICapture for DXGIDisplays and GDICapture for all other displays.
Imports System.Runtime.InteropServices
Public Class DXGICaptureProvider
    Inherits Win32ProviderBase

    ''' <summary>
    ''' Orders displays by ascending Index; List.Sort is not stable, so displays with equal indexes
    ''' may end up in either order.
    ''' </summary>
    Private Class DesktopDisplaySorter
        Implements IComparer(Of DesktopDisplay)

        Public Function Compare(x As DesktopDisplay, y As DesktopDisplay) As Integer Implements IComparer(Of DesktopDisplay).Compare
            If x.Index < y.Index Then Return -1
            If x.Index > y.Index Then Return 1
            Return 0
        End Function
    End Class

    Private m_GPUCopy As Boolean = False
    Private m_GDICaptureProvider As New GDICaptureProvider

    Public Sub New(Optional gpuCopy As Boolean = False)
        m_GPUCopy = gpuCopy

        ' Counts every readable output across all adapters, including those that fail TestDXGI,
        ' e.g. a first output that fails leaves the next kept one at index 1.
        Dim displayIndex As Int32 = 0
        Dim f As IDXGIFactory1 = Nothing
        Dim h As Int32

        Dim displayGuid As Guid = GetType(IDXGIFactory1).GUID
        h = DXGIUnmanaged.CreateDXGIFactory1(displayGuid, f)
        Dim retCode As Int32
        If h = 0 Then
            Try
                Dim adapter1 As IDXGIAdapter1 = Nothing
                Dim adapterIndex As Int32 = 0

                ' Enumeration stops at the first index for which EnumAdapters1 fails, which is how
                ' DXGI marks the end of the list.
                While f.EnumAdapters1(adapterIndex, adapter1) = 0
                    Dim da As New DXGI_ADAPTER_DESC()

                    retCode = adapter1.GetDesc(da)


                    If retCode = 0 Then
                        Dim output1 As IDXGIOutput1 = Nothing
                        Dim outputIndex As Int32 = 0
                        While adapter1.EnumOutputs(outputIndex, output1) = 0
                            Dim out As New DXGI_OUTPUT_DESC
                            retCode = output1.GetDesc(out)
                            If retCode = 0 Then
                                Dim dxgd = New DXGIDisplay(displayIndex)
                                ' The display keeps references to the adapter and output, so
                                ' neither is released here; only the factory is released in the
                                ' Finally below.
                                dxgd.Adapter = adapter1
                                dxgd.Output = output1
                                If DXGICapture.TestDXGI(dxgd) Then
                                    m_Displays.Add(dxgd)
                                End If
                                displayIndex += 1
                            End If
                            outputIndex += 1
                        End While

                    End If
                    adapterIndex += 1
                End While


                ' A GDI display is added only when no display already in the list has the same
                ' Name; add becomes True when a match is found.
                Dim disp2 = m_GDICaptureProvider.GetDisplays()
                If disp2 IsNot Nothing Then
                    For Each dd In disp2
                        Dim add As Boolean = False
                        For Each d In m_Displays
                            If d.Name = dd.Name Then
                                add = True
                                Exit For
                            End If
                        Next
                        If Not add Then
                            m_Displays.Add(dd)
                        End If
                    Next
                    ' Sorting happens only when the GDI provider returned an array.
                    m_Displays.Sort(New DesktopDisplaySorter)
                End If

            Finally
                Marshal.ReleaseComObject(f)
            End Try
        End If
    End Sub


    Public Overrides Function Create(d As DesktopDisplay, s As DesktopSettingsBase) As DesktopCaptureBase
        If TypeOf d Is DXGIDisplay Then
            Return New DXGICapture(d, s, m_GPUCopy)
        End If

        Return New GDICapture(d, s)
    End Function

End Class
