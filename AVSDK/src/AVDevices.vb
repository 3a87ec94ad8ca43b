''' <summary>
''' The capture API's list of devices; a plug-in's subclass finds its cards, and the host creates it.
''' </summary>
Public MustInherit Class AVDevices
    Implements IDisposable

    Private m_Disposed As Boolean

    Protected Sub New()
    End Sub

    Public MustOverride Function GetDevice(index As Integer) As AVDevice
    Public MustOverride Function GetDeviceCount() As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
    End Sub

    Protected Overridable Sub DisposeInternal()
    End Sub
End Class

''' <summary>
''' One card or input, with its channels by type and index.
''' </summary>
Public MustInherit Class AVDevice
    Implements IDisposable

    Private m_Disposed As Boolean

    Public MustOverride ReadOnly Property Name As String
    Public MustOverride Function GetChannel(index As Integer, type As AVChannelType) As AVChannel
    Public MustOverride Function GetChannelCount(type As AVChannelType) As Integer

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
    End Sub

    Protected Overridable Sub DisposeInternal()
    End Sub
End Class
