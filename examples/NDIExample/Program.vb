Imports System.Runtime.InteropServices

''' <summary>
''' Does the host's part for the NDI library: sends a test pattern from one NDISend, finds it,
''' receives it in-process with NDIReceiveProxy, sets tally and prints what arrives. With a number
''' of seconds as argument it then goes on sending the pattern at its frame rate for that long, so that
''' other programs find it.
''' </summary>
Module Program
    Sub Main(args As String())
        Using send As New NDISend("Example")
            Dim src As NDISource
            Using find As New NDIFind(True)
                src = find.GetSources().First(Function(s) s.SourceName = "Example")
            End Using
            Console.WriteLine("Found: " & src.Name & " at " & src.IPAddress)

            Using recv As New NDIReceiveProxy(src, False, False)
                recv.SendTally(True, False)
                Console.WriteLine("Connections: " & send.Connections())

                Dim video As NDIFrame = ColourBars()
                Try
                    send.Send(video)
                    Dim meta As Byte() = Text.Encoding.UTF8.GetBytes("<example frame=""1""/>" & vbNullChar)
                    Marshal.Copy(meta, 0, video.data, meta.Length)
                    send.Send(New NDIFrame With {.type = NDIFrameType.Metadata, .data = video.data, .length = CUInt(meta.Length)})
                Finally
                    Marshal.FreeHGlobal(video.data)
                End Try

                For i As Integer = 1 To 3
                    Dim f As NDIFrame = recv.Receive(1000)
                    If f Is Nothing Then Exit For
                    If f.type = NDIFrameType.Metadata Then
                        Console.WriteLine("Metadata: " & f.GetXML())
                    Else
                        Console.WriteLine(f.type.ToString() & ": " & f.ToString())
                    End If
                Next

                recv.SendMetaData("<reply/>")
                Dim back As NDIFrame = send.Receive(1000)
                If back IsNot Nothing Then Console.WriteLine("Sender got: " & back.GetXML())
            End Using

            If args.Length > 0 Then
                Dim bars As NDIFrame = ColourBars()
                Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
                While sw.Elapsed.TotalSeconds < Double.Parse(args(0))
                    send.Send(bars)
                    Threading.Thread.Sleep(1000 \ 25)
                End While
                Marshal.FreeHGlobal(bars.data)
            End If
        End Using
    End Sub

    ''' <summary>Eight vertical colour bars, 320x180 BGRA at 25 frames a second.</summary>
    Private Function ColourBars() As NDIFrame
        Dim bars As Integer() = {&HFFFFFFFF, &HFFFFFF00, &HFF00FFFF, &HFF00FF00, &HFFFF00FF, &HFFFF0000, &HFF0000FF, &HFF000000}
        Dim pixels(320 * 180 - 1) As Integer
        For i As Integer = 0 To pixels.Length - 1
            pixels(i) = bars((i Mod 320) \ 40)
        Next
        Dim video As New NDIFrame With {.type = NDIFrameType.Video, .xres_samplerate = 320, .yres_channels = 180,
            .fourcc_no_samples = NDIFourCC.BGRA, .stride = 1280, .progressive = True, .aspect_ratio = 16 / 9.0F}
        video.FrameRate = 25
        video.data = Marshal.AllocHGlobal(pixels.Length * 4)
        Marshal.Copy(pixels, 0, video.data, pixels.Length)
        Return video
    End Function
End Module
