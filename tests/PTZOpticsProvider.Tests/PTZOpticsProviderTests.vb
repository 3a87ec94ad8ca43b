Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports PTZProvider
Imports PTZCameraSim
Imports Xunit

''' <summary>
''' Each test gets a new simulated VISCA camera on a free port and a provider already connected to
''' it in the constructor; Dispose disconnects before stopping the camera.
''' </summary>
Public Class PTZOpticsProviderTests
    Implements IDisposable

    ''' <summary>
    ''' Port 0 lets the simulator choose a free port, which is read back through Port.
    ''' </summary>
    Private ReadOnly m_Camera As New VISCACamera(0, False)
    Private ReadOnly m_Provider As New Global.PTZOpticsProvider.PTZOpticsProvider()

    Public Sub New()
        m_Provider.Connect("127.0.0.1:" & m_Camera.Port)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_Provider.Disconnect()
        m_Camera.Dispose()
    End Sub

    <Fact>
    Public Sub ConnectFailsWhenNothingAnswers()
        ' A bound UDP socket that never replies, so the provider's connect gets no answer.
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim p As New Global.PTZOpticsProvider.PTZOpticsProvider()
            Dim ex = Assert.Throws(Of PTZException)(Sub() p.Connect("127.0.0.1:" & CType(silent.Client.LocalEndPoint, IPEndPoint).Port))
            ' The failure is reported as a PTZException with this fixed message, and the provider
            ' stays disconnected.
            Assert.Equal("Could not connect to PTZ", ex.Message)
            Assert.False(p.IsConnected())
        End Using
        ' An IPv6 address makes the IPv4 socket's connect throw; a later Connect still goes through.
        Dim q As New Global.PTZOpticsProvider.PTZOpticsProvider()
        Assert.ThrowsAny(Of SocketException)(Sub() q.Connect("[::1]:" & m_Camera.Port))
        Assert.False(q.IsConnected())
        q.Connect("127.0.0.1:" & m_Camera.Port)
        Assert.NotNull(q.GetPosition())
        q.Disconnect()
    End Sub

    <Fact>
    Public Sub SetPosition2ThenReadBack()
        Assert.True(m_Provider.IsConnected())
        m_Provider.SetPosition2(New PTZPosition With {.Pan = 0.25F, .Tilt = -0.5F, .Zoom = 0.75F}, 0.5F, 1)
        Dim p = m_Provider.GetPosition()
        ' Compared to three decimal places, as the round trip through the camera's own units may
        ' round.
        Assert.Equal(0.25F, p.Pan, 3)
        Assert.Equal(-0.5F, p.Tilt, 3)
        Assert.Equal(0.75F, p.Zoom, 3)
    End Sub

    <Fact>
    Public Sub ContinuousMovesRunUntilStopped()
        m_Provider.PanTilt(PanTiltCommand.UpLeft, 0.5F, 0.5F)
        m_Provider.Zoom(ZoomCommand.Tele, 0.5F)
        m_Provider.Focus(FocusCommand.Near, 0.5F)
        ' The moves run for 300 ms together. UpLeft drives pan negative and tilt positive, Tele
        ' raises zoom and Near raises focus, as the asserts below check.
        Thread.Sleep(300)
        m_Provider.PanTilt(PanTiltCommand.Stop, 0, 0)
        m_Provider.Zoom(ZoomCommand.Stop, 0)
        m_Provider.Focus(FocusCommand.Stop, 0)
        Dim p = m_Provider.GetPosition()
        Assert.True(p.Pan < -0.05F AndAlso p.Tilt > 0.05F AndAlso p.Zoom > 0.05F AndAlso p.Focus > 0.05F)
        Assert.Equal("near", m_Camera.State.FocusMoved)
        ' After the stops, another 200 ms must leave every axis exactly where it was.
        Thread.Sleep(200)
        Dim q = m_Provider.GetPosition()
        Assert.Equal({p.Pan, p.Tilt, p.Zoom, p.Focus}, {q.Pan, q.Tilt, q.Zoom, q.Focus})
    End Sub

    <Fact>
    Public Sub HomeAndTally()
        m_Provider.SetPosition(New PTZPosition With {.Pan = 0.5F, .Tilt = 0.5F})
        ' Home brings pan and tilt back to exactly 0, not just near it.
        m_Provider.PanTilt(PanTiltCommand.Home, 1, 1)
        Dim p = m_Provider.GetPosition()
        Assert.Equal(0.0F, p.Pan)
        Assert.Equal(0.0F, p.Tilt)
        ' Each tuple is (first flag, second flag, expected simulator tally): (True, False) gives
        ' 1, (True, True) gives 2 and (False, False) gives 3. The sleep lets the simulator apply
        ' each command before its state is read.
        For Each c In {(True, False, 1), (True, True, 2), (False, False, 3)}
            m_Provider.Tally(c.Item1, c.Item2)
            Thread.Sleep(100)
            Assert.Equal(c.Item3, m_Camera.State.Tally)
        Next
    End Sub

    <Fact>
    Public Sub PresetRoundTripThroughXMLWithManualFocus()
        m_Provider.Focus(FocusCommand.Manual, 0)
        m_Provider.SetPosition(New PTZPosition With {.Pan = -0.3F, .Tilt = 0.2F, .Zoom = 0.4F, .Focus = 0.6F})
        Dim xml = m_Provider.GetPosition().ToXML()
        ' Home moves the camera away, so restoring from the XML must actually move every axis
        ' back.
        m_Provider.PanTilt(PanTiltCommand.Home, 1, 1)
        m_Provider.SetPosition(PTZPosition.FromXML(xml))
        Dim p = m_Provider.GetPosition()
        Assert.Equal(-0.3F, p.Pan, 3)
        Assert.Equal(0.2F, p.Tilt, 3)
        Assert.Equal(0.4F, p.Zoom, 3)
        Assert.Equal(0.6F, p.Focus, 3)
    End Sub
End Class
