''' <summary>
''' One capture of a display. Capture fills d with the grabbed area: r is relative to the display,
''' and an empty r means the whole display.
''' </summary>
Public MustInherit Class DesktopCaptureBase
    Implements IDisposable

    Protected m_Display As DesktopDisplay
    Protected m_Settings As DesktopSettingsBase
    Private m_Disposed As Boolean

    Public Sub New(d As DesktopDisplay, s As DesktopSettingsBase)
        m_Display = d
        m_Settings = s
    End Sub

    Public MustOverride Function Capture(ByRef d As DesktopCaptureData, r As Rectangle) As DesktopCaptureResult

    ''' <summary>
    ''' True when the capture must be created again, for example after the display changed.
    ''' </summary>
    Public Overridable Function IsInvalid() As Boolean
        Return False
    End Function

    Protected Overridable Sub DisposeInternal()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Disposed Then
            m_Disposed = True
            DisposeInternal()
        End If
    End Sub

End Class

''' <summary>
''' Data is the grabbed frame and DataPrev the frame before it, both 4 bytes per pixel at Stride.
''' </summary>
Public Class DesktopCaptureData
    Public Data As IntPtr
    Public DataPrev As IntPtr
    Public Stride As Integer
    Public Size As Size
End Class

Public Enum DesktopCaptureResult
    Completed
    [Error]
    RegionNotReady
End Enum

Public Enum OperatingSystemType
    Windows
    WindowsLegacy
    OSX
End Enum
