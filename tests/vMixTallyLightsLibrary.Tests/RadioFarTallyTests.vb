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
                p.Open(host)
                Assert.Equal(Text.Encoding.ASCII.GetBytes("WiZnTaLy").Concat({0, 0}), u.Receive(ep))
                ' Input 1 on air, input 2 in preview.
                Assert.Equal(New Byte() {1, 2}, u.Receive(ep).Skip(8))
                host.Execute(New NameValueCollection From {{"Function", "CutDirect"}, {"Input", "3"}})
                Assert.Equal(New Byte() {4, 2}, u.Receive(ep).Skip(8))
                p.Close()
            End Using
        Finally
            File.Delete(szDir & "\radiofartally.txt")
            If (fNewDir) Then Directory.Delete(szDir)
        End Try
    End Sub
End Class
