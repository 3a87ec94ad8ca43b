Imports System.Net

''' <summary>
''' An SRT connection as the host sees it, whatever its mode: it sends TS bytes, or raises what its
''' decoder receives.
''' </summary>
Public MustInherit Class SRTSendReceive
    Inherits SRTBase

    Public Event Connected(sender As Object, e As EventArgs)
    Public Event FrameArrived(sender As Object, e As FrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As SamplesArrivedEventArgs)
    Public Event DataArrived(sender As Object, e As DataArrivedEventArgs)

    ''' <summary>
    ''' Kept here so that a decoder created later starts with the last value set.
    ''' </summary>
    Protected m_DataEnabled As Boolean = False

    Public MustOverride Sub Write(buf() As Byte, len As Integer)
    Public MustOverride Function GetCurrentVideoCodec() As TSCodec
    Public MustOverride Function GetLastDestination() As IPEndPoint
    Public MustOverride Function GetSocket() As SRTBase

    Public Overridable Sub SetDataEnabled(enabled As Boolean)
        m_DataEnabled = enabled
    End Sub

    Protected Sub OnConnected()
        RaiseEvent Connected(Me, EventArgs.Empty)
    End Sub

    Protected Sub OnFrameArrived(e As FrameArrivedEventArgs)
        RaiseEvent FrameArrived(Me, e)
    End Sub

    Protected Sub OnSamplesArrived(e As SamplesArrivedEventArgs)
        RaiseEvent SamplesArrived(Me, e)
    End Sub

    Protected Sub OnDataArrived(e As DataArrivedEventArgs)
        RaiseEvent DataArrived(Me, e)
    End Sub
End Class
