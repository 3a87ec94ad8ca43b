Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports fentaTix
Imports fentaTix.NDI
Imports Xunit

Public Class fentaTixTests

    <Fact>
    Public Sub HelperSavesAThumbnailNamedAfterEachSourceAddress()
        ' A new directory per run, so no PNG from an earlier run can end the wait early; Finally
        ' deletes it.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' The wait below looks up the source by the name "Thumb"; the UTF-8 name is unmanaged
        ' memory, freed in Finally.
        Dim c As New NDIUnmanaged.NDIlib_send_create_t With {.p_ndi_name = NDIUnmanaged.CreateUTF8String("Thumb")}
        Dim send As IntPtr = NDIUnmanaged.NDIlib_send_create(c)
        ' 320x180 pixels at four bytes each is 230400 bytes, and each row is 320*4 = 1280 bytes,
        ' the stride given below.
        Dim pixels(320 * 180 * 4 - 1) As Byte
        ' In BGRA order, byte i+2 is red and i+3 is alpha; blue and green stay 0, so every pixel
        ' is opaque pure red.
        For i As Integer = 0 To pixels.Length - 1 Step 4
            pixels(i + 2) = 255 ' red
            pixels(i + 3) = 255
        Next
        Dim frame As New NDIUnmanaged.NDIlib_video_frame_v2_t With {.xres = 320, .yres = 180, .FourCC = NDIFourCC.BGRA,
            .frame_rate_N = 25, .frame_rate_D = 1, .line_stride_in_bytes = 1280, .p_data = Marshal.AllocHGlobal(pixels.Length),
            .frame_format_type = NDIUnmanaged.NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive}
        ' The frame points at an unmanaged copy of the pixels, freed in Finally.
        Marshal.Copy(pixels, 0, frame.p_data, pixels.Length)
        Try
            Dim address As String
            Using find As New NDIFind(True)
                ' Single throws unless exactly one discovered source has this name.
                address = find.GetSources().Single(Function(s) s.SourceName = "Thumb").IPAddress
            End Using
            Dim png As String = Path.Combine(dir, New String(address.Where(Function(ch) Char.IsDigit(ch)).ToArray()) & ".png")

            ' Program.Main gets the directory as its argument on a background thread, so it cannot
            ' keep the test process alive.
            Dim helper As New Thread(Sub() Program.Main({dir})) With {.IsBackground = True}
            helper.Start()
            Dim sw As Stopwatch = Stopwatch.StartNew()
            ' A frame is sent every 100 ms until the thumbnail appears or 20 s pass.
            While Not File.Exists(png) AndAlso sw.ElapsedMilliseconds < 20000
                NDIUnmanaged.NDIlib_send_send_video_v2(send, frame)
                Thread.Sleep(100)
            End While
            ' The half second lets the PNG be fully written before it is opened.
            Thread.Sleep(500)

            Using bmp As New Bitmap(png)
                ' The thumbnail is expected at half the source size, 160x90, and (80,45) is its
                ' centre.
                Assert.Equal(New Size(160, 90), bmp.Size)
                Assert.Equal(Color.FromArgb(255, 255, 0, 0), bmp.GetPixel(80, 45))
            End Using
        Finally
            NDIUnmanaged.NDIlib_send_destroy(send)
            Marshal.FreeHGlobal(frame.p_data)
            NDIUnmanaged.FreeUTF8String(c.p_ndi_name)
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

    ''' <summary>The source is the example's colour bars, sent by another process.</summary>
    <Fact>
    Public Sub HelperSavesAThumbnailOfASourceInAnotherProcess()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        ' Climbs four levels from the test assembly's folder to reach the example's build output.
        Dim example As String = Path.Combine(Path.GetDirectoryName(GetType(fentaTixTests).Assembly.Location), "../../../../examples/NDIExample/bin/Debug/NDIExample.exe")
        ' Runs the example under mono with the argument 30; it is killed in Finally if it is still
        ' running.
        Dim sender As Process = Process.Start(New ProcessStartInfo("mono", """" & example & """ 30") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Dim address As String = Nothing
            Dim sw As Stopwatch = Stopwatch.StartNew()
            Using find As New NDIFind(True)
                ' Polls discovery every 200 ms, for up to 10 s, until a source named "Example"
                ' appears; FirstOrDefault leaves Nothing while none is found.
                While address Is Nothing AndAlso sw.ElapsedMilliseconds < 10000
                    Thread.Sleep(200)
                    address = find.GetSources().Where(Function(s) s.SourceName = "Example").Select(Function(s) s.IPAddress).FirstOrDefault()
                End While
            End Using
            Assert.NotNull(address)
            Dim png As String = Path.Combine(dir, New String(address.Where(Function(ch) Char.IsDigit(ch)).ToArray()) & ".png")

            Dim helper As New Thread(Sub() Program.Main({dir})) With {.IsBackground = True}
            helper.Start()
            ' The same stopwatch keeps running, so this wait ends 25 s after discovery began, not
            ' 25 s after the helper starts.
            While Not File.Exists(png) AndAlso sw.ElapsedMilliseconds < 25000
                Thread.Sleep(100)
            End While
            Thread.Sleep(500)

            ' The eight bar colours from left to right, as the signed Integers that ToArgb
            ' returns.
            Dim bars As Integer() = {&HFFFFFFFF, &HFFFFFF00, &HFF00FFFF, &HFF00FF00, &HFFFF00FF, &HFFFF0000, &HFF0000FF, &HFF000000}
            Using bmp As New Bitmap(png)
                For i As Integer = 0 To 7
                    ' Eight bars across 160 pixels are 20 pixels each, so i*20+10 is the middle of
                    ' bar i (bar 3 at x = 70) on the middle row, 45.
                    Assert.Equal(bars(i), bmp.GetPixel(i * 20 + 10, 45).ToArgb())
                Next
            End Using
        Finally
            If Not sender.HasExited Then sender.Kill()
            If Directory.Exists(dir) Then Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub QueueKeepsCheckingAfterAHandlerThrows()
        Dim done As New ManualResetEvent(False)
        ' The handler throws for the first source and signals only for the second, so the wait
        ' succeeds only if processing goes on after the exception.
        Using queue As New NDIQueue(1)
            AddHandler queue.ProcessSource, Sub(s, e)
                                                If e.Source.IPAddress = "10.0.0.1" Then Throw New InvalidOperationException()
                                                done.Set()
                                            End Sub
            queue.Add(New NDISource With {.IPAddress = "10.0.0.1"})
            queue.Add(New NDISource With {.IPAddress = "10.0.0.2"})
            ' WaitOne returns False if the event is not set within 5 s, which fails the test.
            Assert.True(done.WaitOne(5000))
        End Using
    End Sub

    <Fact>
    Public Sub DisposeEndsEveryWorker()
        Dim queue As New NDIQueue(3)
        ' The pause gives the workers time to start before Dispose runs.
        Thread.Sleep(200)
        queue.Dispose()
        ' The private m_Threads field is read by reflection, and Join(2000) is True only for a
        ' thread that has ended within 2 s.
        Dim workers = CType(GetType(NDIQueue).GetField("m_Threads", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(queue), Thread())
        Assert.All(workers, Sub(w) Assert.True(w.Join(2000)))
    End Sub
End Class
