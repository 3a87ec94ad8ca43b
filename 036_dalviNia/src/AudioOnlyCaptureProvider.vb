''' <summary>
''' Publishes one source, "Audio", that carries the audio and a still black frame. Audio flows only
''' to senders in a capture set, so this one display is what receivers connect to.
''' </summary>
Public Class AudioOnlyCaptureProvider
    Inherits DesktopProviderBase

    Private m_Displays() As DesktopDisplay = {New AudioOnlyDisplay()}

    Public Overrides Function GetDisplays() As DesktopDisplay()
        Return m_Displays
    End Function

    Public Overrides Function GetWindows() As DesktopWindow()
        Return Nothing
    End Function

    Public Overrides Function Create(d As DesktopDisplay, s As DesktopSettingsBase) As DesktopCaptureBase
        Return New AudioOnlyCapture(d, s)
    End Function

    Private Class AudioOnlyDisplay
        Inherits DesktopDisplay

        Public Sub New()
            MyBase.New(0)
        End Sub

        Public Overrides ReadOnly Property Name As String
            Get
                Return "Audio"
            End Get
        End Property

        Public Overrides Function GetRectangle() As Rectangle
            Return New Rectangle(0, 0, 64, 64)
        End Function
    End Class

    ''' <summary>
    ''' Two zeroed frames of the display's size; the image never changes.
    ''' </summary>
    Private Class AudioOnlyCapture
        Inherits DesktopCaptureBase

        Private m_Frames(1) As IntPtr
        Private m_Size As Size

        Public Sub New(d As DesktopDisplay, s As DesktopSettingsBase)
            MyBase.New(d, s)
            m_Size = d.GetRectangle().Size
            For n As Integer = 0 To 1
                m_Frames(n) = Marshal.AllocHGlobal(m_Size.Width * m_Size.Height * 4)
                Kernel32.ZeroMemory(m_Frames(n), m_Size.Width * m_Size.Height * 4)
            Next
        End Sub

        Public Overrides Function Capture(ByRef d As DesktopCaptureData, r As Rectangle) As DesktopCaptureResult
            d.Data = m_Frames(0)
            d.DataPrev = m_Frames(1)
            d.Stride = m_Size.Width * 4
            d.Size = m_Size
            Return DesktopCaptureResult.Completed
        End Function

        Protected Overrides Sub DisposeInternal()
            For n As Integer = 0 To 1
                Marshal.FreeHGlobal(m_Frames(n))
            Next
        End Sub
    End Class

End Class
