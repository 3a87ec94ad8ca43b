''' <summary>
''' The NDI thumbnail helper: lists the sources every few seconds and saves one small PNG for each,
''' named after its address. args(0), when given, is the folder for the thumbnails.
''' </summary>
Public Module Program
    Private m_CachePath As String

    Const thumbnailExpiryMinutes As Integer = 5
    Const checkIntervalMilliseconds As Integer = 4000
    Const receiveTimeoutMilliseconds As Integer = 5000

    Private Function GetThumbnailPath(address As String) As String
        Return IO.Path.Combine(m_CachePath, StringUtils.Sanitize(address) & ".png")
    End Function

    Public Sub Main(args As String())
        If args.Length > 0 Then
            m_CachePath = args(0)
        Else
            m_CachePath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "NDIHelper")
        End If
        IO.Directory.CreateDirectory(m_CachePath)

        Using find As New NDI.NDIFind(True)
            Using queue As New NDIQueue(1)
                AddHandler queue.ProcessSource, AddressOf ProcessSource
                While True
                    Try
                        For Each src As NDI.NDISource In find.GetSources()
                            ' A missing or stale thumbnail is queued; the queue skips sources
                            ' already waiting and those that failed within the last minute.
                            Dim path As String = GetThumbnailPath(src.IPAddress)
                            If Not IO.File.Exists(path) OrElse IO.File.GetLastWriteTime(path) < Now.AddMinutes(-thumbnailExpiryMinutes) Then
                                src.LowBandwidth = True
                                queue.Add(src)
                            End If
                        Next
                    Catch ex As Exception
                        Console.WriteLine(ex.ToString)
                    End Try
                    Threading.Thread.Sleep(checkIntervalMilliseconds)
                End While
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Takes the first video frame within the timeout and saves it scaled to 160x90. Result stays
    ''' False on a timeout or an error, so the queue retries the source a minute later.
    ''' </summary>
    Private Sub ProcessSource(sender As Object, e As NDIQueueEventArgs)
        Try
            Console.WriteLine("Connecting: " & e.Source.Name)
            Using recv As New NDI.NDIReceive(e.Source, False)
                Dim sw As Stopwatch = Stopwatch.StartNew()
                While sw.ElapsedMilliseconds < receiveTimeoutMilliseconds
                    Dim f As NDI.NDIFrame = recv.Receive(1000)
                    If f IsNot Nothing AndAlso f.type = NDI.NDIFrameType.Video Then
                        Dim format As Imaging.PixelFormat = Imaging.PixelFormat.Format32bppRgb
                        If f.fourcc_no_samples = NDI.NDIFourCC.BGRA Then format = Imaging.PixelFormat.Format32bppArgb
                        Using imported As New Bitmap(CInt(f.xres_samplerate), CInt(f.yres_channels), CInt(f.stride), format, f.data)
                            Using b As New Bitmap(160, 90)
                                Using g As Graphics = Graphics.FromImage(b)
                                    g.DrawImage(imported, New Rectangle(0, 0, b.Width, b.Height))
                                End Using
                                b.Save(GetThumbnailPath(e.Source.IPAddress), Imaging.ImageFormat.Png)
                            End Using
                        End Using
                        e.Result = True
                        Return
                    End If
                End While
            End Using
            Console.WriteLine("Thumbnail.Timeout")
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
    End Sub
End Module
