''' <summary>
''' Moves frames for one channel. The plug-in owns the buffers it hands out and reuses them, so the
''' host is done with a buffer before the next Receive or SendBegin. Timestamps are in 100 ns units.
''' </summary>
Public MustInherit Class AVStream
    Implements IDisposable

    Protected m_Channel As AVChannel
    Private m_Disposed As Boolean

    Protected Sub New(channel As AVChannel)
        m_Channel = channel
    End Sub

    Public ReadOnly Property Channel As AVChannel
        Get
            Return m_Channel
        End Get
    End Property

    Public Overridable Sub StartStream()
    End Sub

    Public Overridable Sub StopStream()
    End Sub

    ''' <summary>
    ''' Leaves video and audio as passed when no frame is ready.
    ''' </summary>
    Public MustOverride Sub Receive(ByRef video As AVBuffer, ByRef audio As AVBuffer)
    Public MustOverride Sub SendBegin(ByRef video As AVBuffer, ByRef audio As AVBuffer)
    Public MustOverride Sub SendEnd()

    ''' <summary>
    ''' The device clock in 100 ns units; 0 where the stream has none.
    ''' </summary>
    Public Overridable Function GetHardwareClock() As Long
        Return 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Disposed Then Return
        m_Disposed = True
        DisposeInternal()
    End Sub

    Protected Overridable Sub DisposeInternal()
    End Sub
End Class
