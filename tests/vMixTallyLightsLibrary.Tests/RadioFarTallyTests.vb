Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class RadioFarTallyTests

    <Fact>
    Public Sub TallyChangeSendsOnAirAndPreviewMasks()
        ' The driver's setting points it at this machine instead of the broadcast address.
        Dim s = CType(Type.GetType("vMixTallyLightsLibrary.My.MySettings, vMixTallyLightsLibrary").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        ' The setting object is found by type name through reflection, and the indexer changes its
        ' value for this process only.
        s("RadioFarAddress") = "127.0.0.1"
        ' fNewDir records whether the test creates the folder, so Finally removes only a folder it
        ' made.
        Dim szDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\vMix"
        Dim fNewDir As Boolean = Not Directory.Exists(szDir)
        Directory.CreateDirectory(szDir)
        ' The driver is opened with this file present and empty.
        File.WriteAllText(szDir & "\radiofartally.txt", "")
        Try
            ' Binds port 9101 on loopback; the 5 s timeout turns a missing datagram into a
            ' SocketException, which fails the test.
            Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 9101))
                u.Client.ReceiveTimeout = 5000
                Dim host As New PluginHost.Host
                Dim p As New vMixTallyLightsLibrary.vMixTallyLights
                Dim ep As IPEndPoint = Nothing
                p.Open(host)
                ' The first datagram is the eight ASCII bytes followed by two zero bytes.
                Assert.Equal(Text.Encoding.ASCII.GetBytes("WiZnTaLy").Concat({0, 0}), u.Receive(ep))
                ' Input 1 on air, input 2 in preview.
                Assert.Equal(New Byte() {1, 2}, u.Receive(ep).Skip(8))
                ' Cutting to input 3 puts it on air: the on-air byte becomes 4, the bit for input
                ' 3 (input 1 is 1, input 2 is 2, input 3 is 4), and preview stays 2.
                host.Execute(New NameValueCollection From {{"Function", "CutDirect"}, {"Input", "3"}})
                Assert.Equal(New Byte() {4, 2}, u.Receive(ep).Skip(8))
                ' Closing before u is disposed releases the driver's socket.
                p.Close()
            End Using
        Finally
            File.Delete(szDir & "\radiofartally.txt")
            ' Removes the folder only if this test created it.
            If (fNewDir) Then Directory.Delete(szDir)
        End Try
    End Sub

    <Fact>
    Public Sub ReopenAndCloseReleaseTheSocket()
        Dim s = CType(Type.GetType("vMixTallyLightsLibrary.My.MySettings, vMixTallyLightsLibrary").GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        s("RadioFarAddress") = "127.0.0.1"
        Dim szDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\vMix"
        Dim fNewDir As Boolean = Not Directory.Exists(szDir)
        Directory.CreateDirectory(szDir)
        File.WriteAllText(szDir & "\radiofartally.txt", "")
        Try
            Using u As New UdpClient(New IPEndPoint(IPAddress.Loopback, 9101))
                u.Client.ReceiveTimeout = 5000
                Dim host As New PluginHost.Host
                Dim p As New vMixTallyLightsLibrary.vMixTallyLights
                Dim ep As IPEndPoint = Nothing
                ' A datagram from port 9101 to a closed socket's port is refused.
                Dim refused = Function(port As Integer) As Boolean
                                  Using probe As New UdpClient
                                      ' ReuseAddress lets the probe bind 9101 while u still holds
                                      ' it, so the probe sends from the port the driver sends to.
                                      probe.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                                      probe.Client.Bind(New IPEndPoint(IPAddress.Loopback, 9101))
                                      probe.Client.ReceiveTimeout = 1000
                                      ' Connecting the UDP socket fixes its peer, so an error
                                      ' caused by the sent byte is reported by the next Receive.
                                      probe.Connect(IPAddress.Loopback, port)
                                      probe.Send({0}, 1)
                                      Try
                                          ' A reply or a 1 s timeout (a TimedOut error) both count
                                          ' as not refused.
                                          probe.Receive(ep)
                                      Catch ex As SocketException
                                          Return ex.SocketErrorCode = SocketError.ConnectionRefused
                                      End Try
                                      Return False
                                  End Using
                              End Function
                ' Each Open sends the first packet and then the tally state.
                p.Open(host)
                u.Receive(ep)
                u.Receive(ep)
                ' After an Open's two datagrams, ep holds the port that Open's socket sends from.
                Dim first As Integer = ep.Port
                ' A second Open without Close; the socket from the first Open is expected to be
                ' closed by now.
                p.Open(host)
                u.Receive(ep)
                u.Receive(ep)
                Dim second As Integer = ep.Port
                Assert.True(refused(first))
                p.Close()
                ' After Close, the second socket must also be gone.
                Assert.True(refused(second))
            End Using
        Finally
            File.Delete(szDir & "\radiofartally.txt")
            If (fNewDir) Then Directory.Delete(szDir)
        End Try
    End Sub
End Class
