Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PTZProvider
Imports PTZCameraSim
Imports Xunit

''' <summary>
''' These tests mirror the PTZOptics ones, but run the VISCA simulator with True as its second
''' argument.
''' </summary>
Public Class VISCAUDPProviderTests
    Implements IDisposable

    Private ReadOnly m_Camera As New VISCACamera(0, True)
    Private ReadOnly m_Provider As New Global.VISCAUDPProvider.VISCAUDPProvider()

    Public Sub New()
        m_Provider.Connect("127.0.0.1:" & m_Camera.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Provider.Disconnect()
        m_Camera.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNothingAnswers()
        ' A bound UDP socket that never replies, so the connect attempt gets no answer.
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim p As New Global.VISCAUDPProvider.VISCAUDPProvider()
            Dim ex = Assert.Throws(Of PTZException)(Sub() p.Connect("127.0.0.1:" & CType(silent.Client.LocalEndPoint, IPEndPoint).Port))
            Assert.Equal("Could not connect to PTZ", ex.Message)
            Assert.False(p.IsConnected())
        End Using
        ' An IPv6 address makes the IPv4 socket's connect throw; a later Connect still goes through.
        Dim q As New Global.VISCAUDPProvider.VISCAUDPProvider()
        Assert.ThrowsAny(Of SocketException)(Sub() q.Connect("[::1]:" & m_Camera.Port))
        Assert.False(q.IsConnected())
        q.Connect("127.0.0.1:" & m_Camera.Port)
        Assert.NotNull(q.GetPosition())
        q.Disconnect()
    End Sub

    <Fact>
    Public Sub SetPositionThenReadBack()
        m_Provider.SetPosition(New PTZPosition With {.Pan = -0.25F, .Tilt = 0.5F, .Zoom = 0.75F})
        Dim p = m_Provider.GetPosition()
        Assert.Equal(-0.25F, p.Pan, 3)
        ' Each axis must read back within three decimal places of what was set.
        Assert.Equal(0.5F, p.Tilt, 3)
        Assert.Equal(0.75F, p.Zoom, 3)
    End Sub

    <Fact>
    Public Sub DiagonalMoveZoomStopAndHome()
        ' UpRight drives pan and tilt positive together.
        m_Provider.PanTilt(PanTiltCommand.UpRight, 0.5F, 0.5F)
        m_Provider.Zoom(ZoomCommand.ZoomIn, 0.5F)
        Thread.Sleep(300)
        m_Provider.PanTilt(PanTiltCommand.Stop, 0, 0)
        m_Provider.Zoom(ZoomCommand.Stop, 0)
        Dim p = m_Provider.GetPosition()
        Assert.True(p.Pan > 0.05F AndAlso p.Tilt > 0.05F AndAlso p.Zoom > 0.05F)
        ' No axis may drift in the 200 ms after the stops.
        Thread.Sleep(200)
        Dim q = m_Provider.GetPosition()
        Assert.Equal({p.Pan, p.Tilt, p.Zoom}, {q.Pan, q.Tilt, q.Zoom})
        m_Provider.PanTilt(PanTiltCommand.Home, 1, 1)
        q = m_Provider.GetPosition()
        ' Home zeroes pan and tilt; zoom is not checked here.
        Assert.Equal({0.0F, 0.0F}, {q.Pan, q.Tilt})
    End Sub
End Class
