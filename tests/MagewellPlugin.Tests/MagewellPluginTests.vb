Imports System.Runtime.InteropServices
Imports AVSDK
Imports MagewellPlugin
Imports Xunit

''' <summary>
''' Drives the plug-in as the host does, against the simulated card of the LibMWCapture stand-in
''' (one HDMI input, 1080p25 unless a test changes the signal).
''' </summary>
Public Class MagewellPluginTests

    Private Shared Function OpenInput() As AVChannel
        ' Each call builds a new enumerator and channel object over the same simulated input, so
        ' two calls give separate objects for one card.
        Return New MagewellDevices().GetDevice(0).GetChannel(0, AVChannelType.Input)
    End Function

    <Fact>
    Public Sub EnumeratesOneDeviceWithOneCaptureChannel()
        Dim devices As New MagewellDevices()
        Assert.Equal(1, devices.GetDeviceCount())
        Dim dev As AVDevice = devices.GetDevice(0)
        Assert.Equal("Simulated HDMI Capture 00-0", dev.Name)
        Assert.Equal(1, dev.GetChannelCount(AVChannelType.Input))
        Assert.Equal(0, dev.GetChannelCount(AVChannelType.Output))
        ' An out-of-range output channel gives Nothing rather than an exception.
        Assert.Null(dev.GetChannel(0, AVChannelType.Output))
        Assert.Equal(dev.Name, dev.GetChannel(0, AVChannelType.Input).Name)
    End Sub

    <Fact>
    Public Sub ConnectorsMapToInputSources()
        Dim ch As AVChannel = OpenInput()
        Assert.Equal({AVVideoConnector.HDMI}, ch.GetSupportedVideoConnectors())
        Assert.Equal({AVAudioConnector.Embedded, AVAudioConnector.Line}, ch.GetSupportedAudioConnectors())
        ch.SetVideoConnector(AVVideoConnector.HDMI)
        Assert.Equal(AVVideoConnector.HDMI, ch.GetVideoConnector())
        ch.SetAudioConnector(AVAudioConnector.Line)
        ' A newly opened channel already reads Line, so the audio connector choice is held below
        ' the channel object.
        Assert.Equal(AVAudioConnector.Line, OpenInput().GetAudioConnector())
        ' Embedded follows the HDMI video input.
        ch.SetAudioConnector(AVAudioConnector.Embedded)
        Assert.Equal(AVAudioConnector.Embedded, ch.GetAudioConnector())
    End Sub

    <Fact>
    Public Sub SignalFormatAndChangeAreReported()
        Dim ch As AVChannel = OpenInput()
        Try
            ' The frame duration is in 100 ns units: 10,000,000 / 166833 ≈ 59.94 fps. The stride
            ' of 2560 is 1280 pixels at 2 bytes each.
            LibMWCapture.SetSignal(1280, 720, 166833, False)
            Dim fmt As AVVideoFormat = ch.GetVideoFormat()
            Assert.Equal(New Size(1280, 720), fmt.Dimensions)
            Assert.Equal(59.94F, fmt.FrameRate)
            Assert.Equal(AVFieldFormat.Progressive, fmt.FieldFormat)
            Assert.Equal(2560, fmt.Stride)
            ' Setting the current format makes it the baseline, so no change is pending.
            ch.SetVideoFormat(fmt)
            Dim changed As AVVideoFormat
            Assert.False(ch.HasFormatChanged(changed))

            LibMWCapture.SetSignal(1920, 1080, 400000, True)
            ' 400000 units per frame is 25 fps; the last argument turns the signal interlaced.
            Assert.True(ch.HasFormatChanged(changed))
            Assert.Equal(New Size(1920, 1080), changed.Dimensions)
            Assert.Equal(25.0F, changed.FrameRate)
            Assert.Equal(AVFieldFormat.Interlaced, changed.FieldFormat)
            ' Each change is reported once.
            Assert.False(ch.HasFormatChanged(changed))
        Finally
            ' Restores the card's default 1080p25 progressive signal even if an assert failed, so
            ' other tests see it.
            LibMWCapture.SetSignal(1920, 1080, 400000, False)
        End Try
    End Sub

    <Fact>
    Public Sub CapturesVideoAndAudio()
        Dim ch As AVChannel = OpenInput()
        ' The stride of 3840 is 1920 pixels at 2 bytes each in YUV.
        ch.SetVideoFormat(New AVVideoFormat With {.Dimensions = New Size(1920, 1080), .FrameRate = 25, .ColorSpace = AVColorSpace.YUV, .Stride = 3840})
        Using str As AVStream = ch.CreateStream()
            str.StartStream()
            Dim stamps As New List(Of Long)
            Dim samples As Integer = 0
            For i As Integer = 1 To 100
                Dim video As AVBuffer = Nothing, audio As AVBuffer = Nothing
                ' Either buffer may come back Nothing on a call, so the loop makes up to 100
                ' attempts.
                str.Receive(video, audio)
                If video IsNot Nothing Then
                    Assert.Equal(3840 * 1080, video.ValidMemorySize)
                    stamps.Add(video.Timestamp)
                    ' Every row starts with a UYVY pixel of the painted bars: chroma around 128, luma in range.
                    Dim px(3) As Byte
                    ' Offset 3840·540 is the start of row 540; byte 1 of a UYVY quad is the first
                    ' luma sample.
                    Marshal.Copy(New IntPtr(video.MemoryPtr.ToInt64() + 3840 * 540), px, 0, 4)
                    Assert.InRange(px(1), 16, 235)
                End If
                If audio IsNot Nothing Then
                    ' Each audio sample takes 4 × 8 = 32 bytes of valid memory.
                    Assert.Equal(audio.Samples * 4 * 8, audio.ValidMemorySize)
                    samples += audio.Samples
                End If
                ' Stops as soon as three frames and some audio have arrived.
                If stamps.Count >= 3 AndAlso samples > 0 Then Exit For
            Next
            str.StopStream()
            Assert.True(stamps.Count >= 3)
            ' Timestamps must strictly increase from frame to frame.
            Assert.True(stamps(1) > stamps(0) AndAlso stamps(2) > stamps(1))
            Assert.True(samples > 0)
        End Using
    End Sub

    <Fact>
    Public Sub RestartKeepsTheHeldPairOutOfCapture()
        Dim ch As AVChannel = OpenInput()
        ch.SetVideoFormat(New AVVideoFormat With {.Dimensions = New Size(1920, 1080), .FrameRate = 25, .ColorSpace = AVColorSpace.YUV, .Stride = 3840})
        Using str As AVStream = ch.CreateStream()
            str.StartStream()
            Dim held As AVBuffer = Nothing, audio As AVBuffer = Nothing
            For i As Integer = 1 To 20
                str.Receive(held, audio)
                If held IsNot Nothing Then Exit For
            Next
            ' The stream is stopped and restarted while the application still holds the last video
            ' buffer.
            str.StopStream()
            str.StartStream()
            ' With frames waiting, each Receive gives the other pair than the one it hands back.
            For i As Integer = 1 To 6
                ' At 25 fps a frame lasts 40 ms, so a 150 ms pause leaves frames waiting at each
                ' call.
                Threading.Thread.Sleep(150)
                Dim video As AVBuffer = Nothing
                str.Receive(video, audio)
                Assert.NotNull(video)
                ' Each call returns a different buffer from the one handed back before it.
                Assert.NotSame(held, video)
                held = video
            Next
            str.StopStream()
        End Using
    End Sub

    <Fact>
    Public Sub OnlyOneStreamPerChannel()
        Dim first As AVStream = OpenInput().CreateStream()
        Dim other As AVChannel = OpenInput()
        ' A second channel object over the same input cannot open a stream while the first one
        ' exists.
        Assert.Throws(Of MagewellException)(Function() other.CreateStream())
        first.Dispose()
        ' Disposing the first stream releases the input, so the second now succeeds.
        other.CreateStream().Dispose()
    End Sub
End Class
