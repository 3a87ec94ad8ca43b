Imports System.Runtime.InteropServices
Imports NDIInterop.NDI
Imports Xunit

Public Class NDIInteropNDITests

    ''' <summary>
    ''' Single throws unless exactly one source has the name, so each test uses its own sender name.
    ''' </summary>
    Private Shared Function FindSource(name As String) As NDISource
        Using find As New NDIFind(True)
            Return find.GetSources().Single(Function(s) s.SourceName = name)
        End Using
    End Function

    ''' <summary>
    ''' Makes up to 21 receives of 100 ms each, skipping frames of other types, and returns Nothing
    ''' if none match.
    ''' </summary>
    Private Shared Function ReceiveType(r As NDIReceiveProxy, t As NDIFrameType) As NDIFrame
        For i As Integer = 0 To 20
            Dim f As NDIFrame = r.Receive(100)
            If f IsNot Nothing AndAlso f.type = t Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Polls the sender for metadata coming back from receivers and returns the first XML
    ''' containing the given text.
    ''' </summary>
    Private Shared Function ReceiveXML(s As NDISend, contains As String) As String
        For i As Integer = 0 To 20
            Dim f As NDIFrame = s.Receive(100)
            If f IsNot Nothing AndAlso f.GetXML().Contains(contains) Then Return f.GetXML()
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub SentVideoAudioAndMetadataArriveAtTheReceiver()
        Using send As New NDISend("Frames"), recv As New NDIReceiveProxy(FindSource("Frames"), False, False)
            ' 32 bytes is 4×2 BGRA pixels at 4 bytes each; the stride of 16 is one 4-pixel row.
            Dim pixels As Byte() = Enumerable.Range(0, 32).Select(Function(i) CByte(i)).ToArray()
            Dim video As New NDIFrame With {.type = NDIFrameType.Video, .xres_samplerate = 4, .yres_channels = 2,
                .fourcc_no_samples = NDIFourCC.BGRA, .stride = 16, .progressive = True}
            video.FrameRate = 29.97F
            video.data = Marshal.AllocHGlobal(32)
            Marshal.Copy(pixels, 0, video.data, 32)
            video.SetFrameXML("<frame n=""1""/>")
            ' The audio frame reuses the video buffer as its data.
            Dim audio As New NDIFrame With {.type = NDIFrameType.Audio, .xres_samplerate = 48000, .yres_channels = 2,
                .fourcc_no_samples = 4, .stride = 16, .data = video.data}
            Try
                send.Send(video)
                send.Send(audio)
                ' Metadata is UTF-8 with a terminating null, and the frame length counts that
                ' null.
                Dim meta As Byte() = Text.Encoding.UTF8.GetBytes("<hello/>" & vbNullChar)
                Marshal.Copy(meta, 0, video.data, meta.Length)
                send.Send(New NDIFrame With {.type = NDIFrameType.Metadata, .data = video.data, .length = CUInt(meta.Length)})
            Finally
                ' The buffer and frame XML are freed after sending; the pixels are later checked
                ' against the managed copy.
                video.FreeFrameXML()
                Marshal.FreeHGlobal(video.data)
            End Try

            Dim v As NDIFrame = ReceiveType(recv, NDIFrameType.Video)
            ' ToString gives "WxH rate p FourCC" for video.
            Assert.Equal("4x2 29.97p BGRA", v.ToString())
            Dim got(31) As Byte
            Marshal.Copy(v.data, got, 0, 32)
            Assert.Equal(pixels, got)
            Assert.StartsWith("<frame n=""1""/>", v.GetFrameXML())
            ' After the video frame, the next receives return the audio frame and then the
            ' metadata frame.
            Dim a As NDIFrame = recv.Receive(100)
            Assert.Equal("48000 hz 2 channels", a.ToString())
            Dim m As NDIFrame = recv.Receive(100)
            Assert.Equal("<hello/>", m.GetXML())
        End Using
    End Sub

    <Fact>
    Public Sub FrameXMLReadsBackWithoutPadding()
        Dim f As New NDIFrame With {.type = NDIFrameType.Video}
        f.SetFrameXML("<frame n=""2""/>")
        Try
            ' The XML read back must equal what was set, with no trailing padding.
            Assert.Equal("<frame n=""2""/>", f.GetFrameXML())
        Finally
            f.FreeFrameXML()
        End Try
    End Sub

    <Fact>
    Public Sub ReceiverTallyMetadataAndConnectionReachTheSender()
        Using send As New NDISend("Tally"), recv As New NDIReceiveProxy(FindSource("Tally"), False, False)
            ' The receiver opened in the Using counts as one connection.
            Assert.Equal(1, send.Connections())
            recv.SendTally(True, False)
            Dim t As New NDIUnmanaged.NDIlib_tally_t
            ' The sender's private m_Instance handle is read by reflection to query its tally
            ' natively, waiting up to 100 ms.
            NDIUnmanaged.NDIlib_send_get_tally(GetType(NDISend).GetField("m_Instance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(send), t, 100)
            Assert.True(t.on_program)
            Assert.False(t.on_preview)

            recv.SendMetaData("<upstream/>")
            recv.SendMetaData("")
            ' The empty string sent above is not delivered: only "<upstream/>" arrives, and
            ' nothing follows it.
            Assert.Equal("<upstream/>", ReceiveXML(send, "<"))
            Assert.Null(send.Receive(100))
        End Using
    End Sub

    <Fact>
    Public Sub PTZAndRecordingFollowTheSourceCapabilities()
        Using send As New NDISend("Camera")
            ' The sender advertises PTZ, recording and a web address in its connection metadata.
            send.SetConnectionMetadata("<capabilities ptz=""true"" recording=""true"" web_control=""http://127.0.0.1/""/>")
            Using recv As New NDIReceiveEx(FindSource("Camera"), False)
                ' Capabilities stay off until UpdateConfiguration reads the sender's connection
                ' metadata.
                Assert.False(recv.PTZEnabled)
                recv.UpdateConfiguration()
                Assert.True(recv.PTZEnabled)
                Assert.True(recv.RecordingEnabled)
                Assert.Equal("http://127.0.0.1/", recv.WebURL)

                recv.SetPosition(0.5F, -0.25F, 0.75F, True, 0.1F)
                ' Waits for the PTZ message that carries the focus value, then checks the other
                ' attributes in it.
                Dim xml As String = ReceiveXML(send, "focus=""0.1""")
                Assert.Contains("pan=""0.5"" tilt=""-0.25"" zoom=""0.75""", xml)
                Assert.Contains("auto_focus=""false""", xml)

                recv.StartStopRecording(True, "take1")
                Assert.True(recv.IsRecording())
                Assert.Equal("take1", recv.GetRecordingFilename())
                ' The 20 ms pause makes the reported recording time greater than zero.
                Threading.Thread.Sleep(20)
                Assert.True(recv.GetRecordingTime() > TimeSpan.Zero)
                recv.StartStopRecording(False, Nothing)
                Assert.False(recv.IsRecording())
            End Using
        End Using

        ' A sender without capability metadata leaves PTZ off, and starting a recording then
        ' throws NDIException.
        Using send As New NDISend("Plain"), recv As New NDIReceiveEx(FindSource("Plain"), False)
            recv.UpdateConfiguration()
            Assert.False(recv.PTZEnabled)
            Assert.Throws(Of NDIException)(Sub() recv.StartStopRecording(True, "take2"))
        End Using
    End Sub
End Class
