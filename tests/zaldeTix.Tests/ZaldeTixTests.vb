Imports System.Net
Imports System.Threading
Imports Xunit
Imports zaldeTix

Public Class ZaldeTixTests

    <Fact>
    Public Sub AdtsHeaderRoundTrip()
        ' Nine bytes leave room for the header; the reader reports 7 as the offset, the length of
        ' a header without CRC.
        Dim buf(8) As Byte
        ' 7350 is one of the sample rates ADTS can index; 44000 is not, so the last constructor
        ' throws.
        Dim w As New ADTSWriter(MPEG4AudioObjectType.AACLC, 7350, 2)
        w.WriteHeader(buf, 512)
        Dim r As New ADTSReader
        r.ReadHeader(buf)
        Assert.Equal(MPEG4AudioObjectType.AACLC, r.Type)
        Assert.Equal(7350, r.SampleRate)
        Assert.Equal(2, r.Channels)
        Assert.Equal(512, r.FrameLength)
        Assert.Equal(7, r.FramesOffset)
        Assert.Equal(1, r.Frames)
        Assert.Throws(Of VCException)(Function() New ADTSWriter(MPEG4AudioObjectType.AACLC, 44000, 2))
    End Sub

    <Fact>
    Public Sub RationalIntervals()
        ' Intervals are in 100 ns ticks: 10,000,000*1001/24000 = 417083.3 gives 417083, and
        ' 10,000,000/25 = 400000.
        Assert.Equal(417083, New VCRational(24000, 1001).ToInterval)
        Assert.Equal(400000, New VCRational(25, 1).ToInterval)
        ' The interval maps back to 1001/24000, not to 417083/10,000,000.
        Dim r = VCRational.FromInterval(417083)
        Assert.Equal(1001, r.num)
        Assert.Equal(24000, r.den)
        ' At 400000 ticks per frame (25 fps), 2 s = 20,000,000 ticks is 50 frames.
        Assert.Equal(50, VCUtils.GetKeyFrameIntervalFromSeconds(400000, 2))
    End Sub

    <Fact>
    Public Sub ClockRunsFromStartTime()
        Dim c As New VCClock
        Assert.Equal(0L, c.GetTime)
        ' The clock starts at 5,000,000 ticks; after waiting 20 ms, the check allows 1 ms of
        ' slack.
        c.Start(5000000)
        Assert.True(c.WaitForTime(c.GetTime + 20 * VCClock.TICKS_PER_MS))
        Assert.True(c.GetTime >= 5000000 + 19 * VCClock.TICKS_PER_MS)
        ' Stop resets the time to 0, and WaitForTime on a stopped clock returns False.
        c.Stop()
        Assert.Equal(0L, c.GetTime)
        Assert.False(c.WaitForTime(1))
    End Sub

    <Fact>
    Public Sub ClockRateChangeKeepsElapsedTime()
        Dim c As New VCClock
        c.Start(0)
        Thread.Sleep(200)
        Dim before = c.GetTime
        ' A rate change must not rescale time already passed: 200 ms times 10 would jump 2000 ms,
        ' past the 1000 ms limit.
        c.Rate = 10
        Assert.True(c.GetTime - before < 1000 * VCClock.TICKS_PER_MS)
    End Sub

    <Fact>
    Public Sub FramePoolHandsOutAndTakesBack()
        ' One frame only, so a second GetFrame yields Nothing while the first is out.
        Dim pool As New VCFramePool({New VCMemoryFrame(16)})
        Dim f = pool.GetFrame
        Assert.NotNull(f)
        Assert.Null(pool.GetFrame)
        ' As an encoder does: the frame is held while encoding and released by its timestamp.
        f.Timestamp = 7
        ' A balanced AddRef and Release does not return the frame; only ReleaseTimestamp with its
        ' timestamp, 7, puts it back, taking QueueCount from 0 to 1.
        f.AddRef()
        f.Release()
        Assert.Equal(0, pool.QueueCount)
        pool.ReleaseTimestamp(7)
        Assert.Equal(1, pool.QueueCount)
        ' A frame that did not come from the pool is refused.
        Assert.Throws(Of VCException)(Sub() pool.ReturnFrame(New VCMemoryFrame(16)))
    End Sub

    <Fact>
    Public Sub BufferQueueKeepsOrderAndLatency()
        Dim q As New VCBufferQueue(Of String)(Stopwatch.StartNew)
        q.Enqueue("a")
        q.Enqueue("b")
        ' After 20 ms, the head item's latency must be at least 15 ms, which allows 5 ms of slack.
        Thread.Sleep(20)
        Assert.Equal("a", q.Dequeue)
        Assert.True(q.Latency >= 15)
        Assert.Equal("b", q.Dequeue)
        ' Dequeue on an empty queue gives Nothing.
        Assert.Null(q.Dequeue)
    End Sub

    ''' <summary>
    ''' A listener and a caller connect over 127.0.0.1 through the native library; Write stops at
    ''' the integrity gate, so no data leaves the caller.
    ''' </summary>
    <Fact>
    Public Sub SrtListenerAndCallerConnect()
        Dim port = GetFreeUdpPort()
        Dim ep As New IPEndPoint(IPAddress.Loopback, port)
        ' The listener is given 120 and no passphrase; it is not connected until a caller arrives.
        Using listener = SRT.CreateInstance(SRTConnectionType.Listener, ep, Nothing, 120, Nothing, 0, Nothing, False, 0, 0)
            Assert.False(listener.IsConnected)
            Using caller = SRT.CreateInstance(SRTConnectionType.Caller, New IPEndPoint(IPAddress.Any, 0), ep, 120, Nothing, 0, Nothing, False, 0, 0)
                Dim deadline = DateTime.Now.AddSeconds(10)
                ' Polls every 50 ms until both ends are connected or 10 s pass.
                Do Until (caller.IsConnected AndAlso listener.IsConnected) OrElse DateTime.Now > deadline
                    Thread.Sleep(50)
                Loop
                Assert.True(caller.IsConnected)
                Assert.True(listener.IsConnected)
                Assert.Equal(ep, caller.GetLastDestination)

                ' 1316 bytes is seven 188-byte transport stream packets.
                caller.Write(New Byte(1315) {}, 1316)
                Thread.Sleep(200)
                Assert.Equal(0L, caller.GetSocket.GetStatistics(False, False).pktSentTotal)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Eight characters of two bytes each in the ANSI code page: the key is set by its byte count.
    ''' </summary>
    <Fact>
    Public Sub SrtConnectsWithMultiBytePassphrase()
        Dim port = GetFreeUdpPort()
        Dim ep As New IPEndPoint(IPAddress.Loopback, port)
        ' Counted in characters this is 8, below SRT's 10-byte minimum; counted in bytes it is 16.
        Dim pass = "秘密のパスワード"
        Using listener = SRT.CreateInstance(SRTConnectionType.Listener, ep, Nothing, 120, pass, 0, Nothing, False, 0, 0)
            Using caller = SRT.CreateInstance(SRTConnectionType.Caller, New IPEndPoint(IPAddress.Any, 0), ep, 120, pass, 0, Nothing, False, 0, 0)
                Dim deadline = DateTime.Now.AddSeconds(10)
                Do Until (caller.IsConnected AndAlso listener.IsConnected) OrElse DateTime.Now > deadline
                    Thread.Sleep(50)
                Loop
                Assert.True(caller.IsConnected)
                Assert.True(listener.IsConnected)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The port is free only when the method returns; another process could take it before SRT
    ''' binds.
    ''' </summary>
    Private Shared Function GetFreeUdpPort() As Integer
        Using u As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(u.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function
End Class
