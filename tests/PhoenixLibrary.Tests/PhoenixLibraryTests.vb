Imports System.Collections.Generic
Imports System.Net
Imports System.Threading
Imports PhoenixLibrary
Imports Xunit

Public Class PhoenixLibraryTests

    ' Sends the relay host's and the call server's requests to the test's server on this machine.
    Private Class Loopback
        Implements IWebRequestCreate
        Public Shared URL As String

        Public Function Create(u As Uri) As WebRequest Implements IWebRequestCreate.Create
            Return WebRequest.CreateDefault(New Uri(URL & u.PathAndQuery.TrimStart("/"c)))
        End Function
    End Class

    <Fact>
    Public Sub SessionKeyIsCreatedValidatedAndGivesServers()
        Dim l As New Sockets.TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Loopback.URL = "http://127.0.0.1:" & CType(l.LocalEndpoint, IPEndPoint).Port & "/"
        l.Stop()
        WebRequest.RegisterPrefix(WebRTCConstants.HOST_URL, New Loopback)
        WebRequest.RegisterPrefix("https://calls.example/", New Loopback)
        Using h As New HttpListener
            h.Prefixes.Add(Loopback.URL)
            h.Start()
            Dim serve As New Thread(Sub()
                                        Try
                                            While True
                                                Dim c As HttpListenerContext = h.GetContext()
                                                Dim q = c.Request.QueryString
                                                Dim s As String = ""
                                                If q("C") = "CreateSession" AndAlso q("A") = "auth" Then
                                                    s = "k1"
                                                ElseIf q("C") = "ValidateSession" AndAlso q("K") <> "k1" Then
                                                    c.Response.StatusCode = 404
                                                ElseIf c.Request.Url.AbsolutePath = "/turn.ashx" Then
                                                    If q("Key") = "k1" AndAlso q("STUN") = "1" Then s = "stun:a:3478" & vbCrLf & vbCrLf & "turn:b:3478" & vbCrLf Else c.Response.StatusCode = 500
                                                End If
                                                Dim b() As Byte = Text.Encoding.UTF8.GetBytes(s)
                                                c.Response.OutputStream.Write(b, 0, b.Length)
                                                c.Response.Close()
                                            End While
                                        Catch ex As Exception
                                        End Try
                                    End Sub)
            serve.IsBackground = True
            serve.Start()

            Dim key As String = WebRTCSession.CreateServerKey("auth")
            Assert.Equal("k1", key)
            Assert.True(WebRTCSession.ValidateServerKey("auth", key))
            Assert.False(WebRTCSession.ValidateServerKey("auth", "k2"))
            Assert.Equal({"stun:a:3478", "turn:b:3478"}, WebRTCServer.GetServers(key))
            Assert.Throws(Of WebRTCException)(Function() WebRTCServer.GetServers("k2"))
        End Using
    End Sub

    ' The receive path of WebRTCInstance.QueueFrame up to the JitterBuffer: its thread needs
    ' winmm.dll (timeBeginPeriod), a Windows library, so the pacing itself is followed, not run.
    <Fact>
    Public Sub SenderTimesMapToRenderTimesInOrderAcrossRtpWrap()
        Dim rtp As New RTPToNTP(WebRTCInstance.VIDEO_CLOCK_RATE)
        ' Sender report: NTP 10 s (in ticks) is RTP 2^32 - 450, so the second frame wraps.
        rtp.Update(New WebRTCSREventArgs With {.StreamType = WebRTCStreamType.Video, .NTPTimestamp = 100000000, .RTPTimestamp = 4294966846L})
        Dim c As New JitterClock(True)
        Dim arrival As Long = c.GetClock
        For f As Integer = 0 To 4
            ' Frames 10 ms (900 units) apart.
            Dim ts As Long = rtp.GetTimestamp((4294966846L + f * 900) Mod 4294967296L)
            ' Within one tick: the 90 kHz rate is not exact in floating point.
            Assert.InRange(ts - (100000000L + f * 100000L), -1L, 1L)
            Dim render As Long = c.GetTimestamp(Nothing, ts, arrival)
            Assert.InRange(render - (arrival + JitterClock.MINIMUM_BUFFER + f * 100000L), -2L, 2L)
        Next
        ' A frame more than the low-latency maximum ahead re-anchors: it renders after the minimum buffer.
        Assert.Equal(arrival + JitterClock.MINIMUM_BUFFER, c.GetTimestamp(Nothing, 200000000, arrival))
    End Sub

    <Fact>
    Public Sub OpusEncodesAndDecodesATone()
        Using c As New OpusCodec(48000, 2, 20)
            Dim pcm(3839) As Byte
            Dim outs As New List(Of PCMBuffer)
            For f As Integer = 0 To 9
                For s As Integer = 0 To 959
                    Dim v As Short = CShort(8000 * Math.Sin(2 * Math.PI * 1000 * (f * 960 + s) / 48000))
                    BitConverter.GetBytes(v).CopyTo(pcm, s * 4)
                    BitConverter.GetBytes(v).CopyTo(pcm, s * 4 + 2)
                Next
                Dim enc() As Byte = c.Encode(pcm, 960)
                Assert.InRange(enc.Length, 1, 3840)
                ' Frame 6 is lost: its audio comes back from frame 7's in-band FEC or concealment.
                outs.Add(c.Decode(If(f = 6, Nothing, enc)))
            Next
            Assert.Null(outs(0))
            For f As Integer = 1 To 9
                Assert.Equal(3840, outs(f).Length)
            Next
            ' 1 kHz gives 40 sign changes in 20 ms (one channel).
            Dim crossings As Integer = 0
            For s As Integer = 1 To 959
                If Math.Sign(BitConverter.ToInt16(outs(5).Data, s * 4)) <> Math.Sign(BitConverter.ToInt16(outs(5).Data, s * 4 - 4)) Then crossings += 1
            Next
            Assert.InRange(crossings, 36, 44)
        End Using
    End Sub

    <Fact>
    Public Sub OpusUsesABitrateSetBeforeTheFirstEncode()
        Using c As New OpusCodec(48000, 2, 20)
            c.SetBitrate(12000)
            Dim pcm(3839) As Byte
            Dim total As Integer = 0
            For f As Integer = 0 To 9
                For s As Integer = 0 To 1919
                    BitConverter.GetBytes(CShort(8000 * Math.Sin(2 * Math.PI * 1000 * (f * 960 + s \ 2) / 48000))).CopyTo(pcm, s * 2)
                Next
                total += c.Encode(pcm, 960).Length
            Next
            ' 12 kbit/s is 30 bytes per 20 ms packet; the 64 kbit/s default gives over 100.
            Assert.InRange(total \ 10, 1, 60)
        End Using
    End Sub

    <Fact>
    Public Sub OpusCorruptPacketDecodesToNothing()
        Using c As New OpusCodec(48000, 2, 20)
            ' A code 3 packet (several frames) that says it holds none; the first call only primes.
            Assert.Null(c.Decode({&H3, &H0}))
            Assert.Null(c.Decode(Nothing))
        End Using
    End Sub

End Class
