''' <summary>
''' Platform source of audio devices and their captures.
''' </summary>
Public MustInherit Class AudioProviderBase

    Public MustOverride Function GetDevices() As AudioDevice()
    Public MustOverride Function Create(d As AudioDevice) As AudioCaptureBase

    Public Shared Function Create() As AudioProviderBase
        Return HAL.CreateAudioProvider()
    End Function

End Class

''' <summary>
''' Name is what the AudioDevice setting is matched against; Id is the platform's own.
''' </summary>
Public Class AudioDevice

    Private m_Name As String
    Private m_ID As String

    Public Sub New(name As String, id As String)
        m_Name = name
        m_ID = id
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    Public ReadOnly Property ID As String
        Get
            Return m_ID
        End Get
    End Property

End Class

''' <summary>
''' Capture waits for the next block. Data stays valid until the next call.
''' </summary>
Public MustInherit Class AudioCaptureBase
    Implements IDisposable

    Public MustOverride Function Capture(d As AudioCaptureData) As AudioCaptureResult
    Public MustOverride Sub Dispose() Implements IDisposable.Dispose

End Class

''' <summary>
''' Planar 32-bit float: Samples values for the first channel, then for the next.
''' </summary>
Public Class AudioCaptureData
    Public Data As IntPtr
    Public SampleRate As Integer
    Public Channels As Integer
    Public Samples As Integer
End Class

Public Enum AudioCaptureResult
    Completed
    [Error]
End Enum
