Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PTZProvider
Imports PTZCameraSim
Imports Xunit

''' <summary>
''' The same VISCA simulator setup as the PTZOptics tests. Here zoom is read through the provider,
''' while pan and tilt are checked on the simulator's state directly.
''' </summary>
Public Class ZCamProviderTests
    Implements IDisposable

    Private ReadOnly m_Camera As New VISCACamera(0, False)
    Private ReadOnly m_Provider As New Global.ZCamProvider.ZCamProvider()

    Public Sub New()
        m_Provider.Connect("127.0.0.1:" & m_Camera.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Provider.Disconnect()
        m_Camera.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNothingAnswers()
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim p As New Global.ZCamProvider.ZCamProvider()
            Dim ex = Assert.Throws(Of PTZException)(Sub() p.Connect("127.0.0.1:" & CType(silent.Client.LocalEndPoint, IPEndPoint).Port))
            Assert.Equal("Could not connect to PTZ", ex.Message)
            Assert.False(p.IsConnected())
        End Using
        ' An IPv6 address makes the IPv4 socket's connect throw; a later Connect still goes through.
        Dim q As New Global.ZCamProvider.ZCamProvider()
        Assert.ThrowsAny(Of SocketException)(Sub() q.Connect("[::1]:" & m_Camera.Port))
        Assert.False(q.IsConnected())
        q.Connect("127.0.0.1:" & m_Camera.Port)
        Assert.NotNull(q.GetPosition())
        q.Disconnect()
    End Sub

    ''' <summary>This provider moves and reads zoom and focus only; pan and tilt stay where they are.</summary>
    <Fact>
    Public Sub SetPositionMovesZoomOnly()
        m_Provider.SetPosition2(New PTZPosition With {.Pan = 0.5F, .Tilt = 0.5F, .Zoom = 0.75F}, 1, 1)
        Dim p = m_Provider.GetPosition()
        Assert.Equal(0.75F, p.Zoom, 3)
        ' Pan and tilt in the simulator stay at their starting 0.
        Assert.Equal({0.0F, 0.0F}, {m_Camera.State.Pan, m_Camera.State.Tilt})
    End Sub

    ''' <summary>Right drives pan only, Down tilt only.</summary>
    <Fact>
    Public Sub StraightDirectionsMoveOneAxis()
        ' s is the simulator's live state, so later reads see each move.
        Dim s = m_Camera.State
        m_Provider.PanTilt(PanTiltCommand.Right, 0.5F, 0.5F)
        Thread.Sleep(300)
        ' This provider stops with None, where the other providers use Stop.
        m_Provider.PanTilt(PanTiltCommand.None, 0, 0)
        ' Its result is unused; the call serves only as a round trip before the simulator's state
        ' is read.
        m_Provider.GetPosition()
        Dim pan = s.Pan
        Assert.True(pan > 0.05F)
        Assert.Equal(0.0F, s.Tilt)
        m_Provider.PanTilt(PanTiltCommand.Down, 0.5F, 0.5F)
        Thread.Sleep(300)
        m_Provider.PanTilt(PanTiltCommand.None, 0, 0)
        m_Provider.GetPosition()
        Assert.True(s.Tilt < -0.05F)
        ' Down must leave the pan from the first move exactly unchanged.
        Assert.Equal(pan, s.Pan)
    End Sub

    <Fact>
    Public Sub ContinuousMovesStopAndHome()
        ' DownLeft drives pan and tilt negative together.
        m_Provider.PanTilt(PanTiltCommand.DownLeft, 0.5F, 0.5F)
        m_Provider.Zoom(ZoomCommand.ZoomIn, 0.5F)
        Thread.Sleep(300)
        m_Provider.PanTilt(PanTiltCommand.None, 0, 0)
        m_Provider.Zoom(ZoomCommand.None, 0)
        Dim z = m_Provider.GetPosition().Zoom
        Dim s = m_Camera.State
        Assert.True(s.Pan < -0.05F AndAlso s.Tilt < -0.05F AndAlso z > 0.05F)
        Thread.Sleep(200)
        ' Zoom must not drift in the 200 ms after the stop.
        Assert.Equal(z, m_Provider.GetPosition().Zoom)
        m_Provider.PanTilt(PanTiltCommand.Home, 1, 1)
        m_Provider.GetPosition()
        ' Home zeroes pan and tilt in the simulator.
        Assert.Equal({0.0F, 0.0F}, {s.Pan, s.Tilt})
    End Sub
End Class
