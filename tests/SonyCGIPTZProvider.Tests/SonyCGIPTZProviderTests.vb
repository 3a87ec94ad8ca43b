Imports System.Threading
Imports PTZProvider
Imports PTZCameraSim
Imports Xunit

''' <summary>
''' Each test builds a simulated CGI camera on a free port and connects a new provider to it;
''' Dispose disconnects before stopping the camera.
''' </summary>
Public Class SonyCGIPTZProviderTests
    Implements IDisposable

    Private ReadOnly m_Camera As New CGICamera(0)
    Private ReadOnly m_Provider As New Global.SonyCGIPTZProvider.SonyCGIPTZProvider()

    Public Sub New()
        m_Provider.Connect("127.0.0.1:" & m_Camera.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Provider.Disconnect()
        m_Camera.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectProbesAndSetPositionReadsBack()
        Assert.True(m_Provider.IsConnected())
        m_Provider.SetPosition(New PTZPosition With {.Pan = 0.25F, .Tilt = -0.5F, .Zoom = 0.75F})
        Dim p = m_Provider.GetPosition()
        Assert.Equal(0.25F, p.Pan, 3)
        Assert.Equal(-0.5F, p.Tilt, 3)
        Assert.Equal(0.75F, p.Zoom, 3)
    End Sub

    <Fact>
    Public Sub ConnectAgainAfterAFailedConnectSucceeds()
        ' A listener bound to port 0 and then stopped leaves a port nothing listens on, so Connect
        ' fails.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim provider As New Global.SonyCGIPTZProvider.SonyCGIPTZProvider()
        Assert.ThrowsAny(Of Exception)(Sub() provider.Connect("127.0.0.1:" & port))
        ' The same provider object must still connect after that failure.
        provider.Connect("127.0.0.1:" & m_Camera.Port)
        Assert.True(provider.IsConnected())
    End Sub

    <Fact>
    Public Sub ContinuousMovesStopAndHome()
        m_Provider.PanTilt(PanTiltCommand.Left, 0.5F, 0.5F)
        m_Provider.Zoom(ZoomCommand.ZoomIn, 0.5F)
        Thread.Sleep(300)
        m_Provider.PanTilt(PanTiltCommand.Stop, 0, 0)
        m_Provider.Zoom(ZoomCommand.StopZoom, 0)
        Dim p = m_Provider.GetPosition()
        ' Left moves pan negative and leaves tilt exactly 0; ZoomIn raises zoom.
        Assert.True(p.Pan < -0.05F AndAlso p.Tilt = 0 AndAlso p.Zoom > 0.05F)
        Thread.Sleep(200)
        Dim q = m_Provider.GetPosition()
        ' Pan and zoom must not drift after the stops.
        Assert.Equal({p.Pan, p.Zoom}, {q.Pan, q.Zoom})
        m_Provider.PanTilt(PanTiltCommand.Home, 1, 1)
        q = m_Provider.GetPosition()
        ' On this provider, Home also resets zoom to 0.
        Assert.Equal({0.0F, 0.0F, 0.0F}, {q.Pan, q.Tilt, q.Zoom})
    End Sub
End Class
