' Captures whole displays and single windows and streams each one's video and audio through its
' own network sender, using three background threads. The update thread creates one
' CaptureInstance per display at startup. It then polls the window list about once a second and
' rebuilds an array of CaptureSets in m_Sets: each set says which rectangle of a display to grab
' and which sub-regions of that grab go to which sender. The capture and audio threads take a
' local copy of m_Sets on each loop. They grab frames or audio blocks and send them to each
' region's sender while holding that instance's video or audio lock. UpdateSettings restarts the
' threads whose inputs changed.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class DesktopCaptureServer
    ''' <summary>
    ''' One instance per display, filled once when the update thread starts and cleared when it
    ''' exits; only the update thread touches this list.
    ''' </summary>
    Private m_Displays As New List(Of CaptureInstance)
    ''' <summary>
    ''' One instance per window the provider reports, matched across polls by UniqueID, so a moved
    ''' window keeps its sender.
    ''' </summary>
    Private m_Windows As New List(Of CaptureInstance)
    ''' <summary>
    ''' Replaced as a whole on each update pass and set to Nothing on exit; readers copy the
    ''' reference into a local before iterating, so a swap mid-loop does not affect them.
    ''' </summary>
    Private m_Sets() As CaptureSet
    Private m_UpdateThread As Threading.Thread
    Private m_CaptureThread As Threading.Thread
    Private m_AudioThread As Threading.Thread
    ''' <summary>
    ''' Exit flag shared by the update and capture threads; the audio thread has its own so it can
    ''' restart alone.
    ''' </summary>
    Private m_ExitThread As Boolean
    Private m_ExitAudioThread As Boolean
    ''' <summary>
    ''' Counts only the frames in which at least one region's copy succeeded; reading FPS resets it.
    ''' </summary>
    Private m_FPS As Integer = 0
    Private m_Connections As Integer = 0
    Private m_Settings As DesktopSettingsBase
    Private m_ErrorLog As New StringBuilder
    Private m_Utils As DesktopUtils
    Private m_CaptureProvider As String
    Private m_OMT As Boolean

    ''' <summary>
    ''' One capture source with its sender and staging buffer: Display is set for displays and
    ''' Window for windows, and only display instances get a Capture object.
    ''' </summary>
    Private Class CaptureInstance
        Public Display As DesktopDisplay
        Public Capture As DesktopCaptureBase
        Public Window As DesktopWindow
        Public Network As NetworkSendBase
        Public Rectangle As Rectangle
        Public Buffer As IntPtr
        Public BufferLength As Integer
        ''' <summary>
        ''' The capture thread holds the video lock and the audio thread holds the audio lock while
        ''' sending, and DisposeWindow takes both, so a sender is not disposed during a send.
        ''' </summary>
        Protected m_VideoLock As New Object
        Protected m_AudioLock As New Object


        Public Sub DisposeAll()
            If Capture IsNot Nothing Then
                Capture.Dispose()
                Capture = Nothing
            End If
            DisposeWindow()
        End Sub

        Public ReadOnly Property VideoLock As Object
            Get
                Return m_VideoLock
            End Get
        End Property

        Public ReadOnly Property AudioLock As Object
            Get
                Return m_AudioLock
            End Get
        End Property

        Public Sub CreateBuffer(ByVal length As Integer)
            DisposeBuffer()
            ' Integer division binds first, so this allocates length plus 16384 bytes;
            ' BufferLength records only the requested length, which the grow check in the capture
            ' thread compares against.
            Buffer = Marshal.AllocHGlobal(length + 32768 \ 2)
            BufferLength = length
        End Sub

        Private Sub DisposeBuffer()
            If Buffer <> IntPtr.Zero Then
                Marshal.FreeHGlobal(Buffer)
                Buffer = IntPtr.Zero
                BufferLength = 0
            End If
        End Sub

        Public Sub DisposeWindow()
            ' Waits up to 500 ms for each lock, video first; if either wait times out, the sender
            ' and buffer are left as they are.
            If Monitor.TryEnter(m_VideoLock, 500) Then
                Try
                    If Monitor.TryEnter(m_AudioLock, 500) Then
                        Try
                            If Network IsNot Nothing Then
                                Network.Dispose()
                                Network = Nothing
                            End If
                            DisposeBuffer()
                        Finally
                            Monitor.Exit(m_AudioLock)
                        End Try
                    End If
                Finally
                    Monitor.Exit(m_VideoLock)
                End Try
            End If
        End Sub

    End Class

    ''' <summary>
    ''' One display's grab: Rectangle is relative to the display origin once the update pass
    ''' finishes, and each region is cut from the captured frame.
    ''' </summary>
    Private Class CaptureSet
        Public Capture As DesktopCaptureBase
        Public Rectangle As Rectangle
        Public Regions As CaptureRegion()
    End Class

    ''' <summary>
    ''' SubRectangle is relative to the set's rectangle, and an empty rectangle means the whole
    ''' captured frame; Clear forces both buffers for the region to be cleared before its first
    ''' copy.
    ''' </summary>
    Private Class CaptureRegion
        Public SubRectangle As Rectangle
        Public Instance As CaptureInstance
        Public Clear As Boolean = True

        Public Sub New(ByVal i As CaptureInstance, ByVal r As Rectangle)
            SubRectangle = r
            Instance = i
        End Sub
    End Class

    Public ReadOnly Property CaptureProvider As String
        Get
            Return m_CaptureProvider
        End Get
    End Property

    Public Sub New(ByVal omt As Boolean)
        HAL.PreventSleep()
        m_Settings = HAL.CreateSettings()
        m_Utils = DesktopUtils.Create()
        m_OMT = omt
    End Sub

    Public ReadOnly Property IsOMT As Boolean
        Get
            Return m_OMT
        End Get
    End Property

    Public ReadOnly Property Settings As DesktopSettingsBase
        Get
            Return m_Settings
        End Get
    End Property

    ''' <summary>
    ''' The capture and update threads start only if they are not already running, while StartAudio
    ''' always starts a new audio thread.
    ''' </summary>
    Public Sub Start()
        StartCapture()
        StartAudio()
    End Sub


    Private Sub StartCapture()
        If m_UpdateThread Is Nothing Then
            m_ExitThread = False

            m_UpdateThread = New Threading.Thread(AddressOf _UpdateThread)
            m_UpdateThread.IsBackground = True
            m_UpdateThread.Start()

            m_CaptureThread = New Threading.Thread(AddressOf _CaptureThread)
            m_CaptureThread.IsBackground = True
            m_CaptureThread.Start()
        End If
    End Sub

    Private Sub StartAudio()
        m_ExitAudioThread = False

        m_AudioThread = New Threading.Thread(AddressOf _AudioThread)
        m_AudioThread.IsBackground = True
        m_AudioThread.Start()
    End Sub

    Private Sub StopCapture()
        If m_UpdateThread IsNot Nothing Then
            m_ExitThread = True
            ' The capture thread is joined first; the update thread gets an extra second because
            ' its loop sleeps in 500 ms steps and then disposes every instance. References are
            ' cleared even if a join times out.
            m_CaptureThread.Join(2000)
            m_UpdateThread.Join(2000 + 1000)

            m_UpdateThread = Nothing
            m_CaptureThread = Nothing
        End If
    End Sub

    Public Sub [Stop]()
        StopAudio()
        StopCapture()
    End Sub

    Private Sub StopAudio()
        If m_AudioThread IsNot Nothing Then
            m_ExitAudioThread = True
            m_AudioThread.Join(500)
            m_AudioThread = Nothing
        End If
    End Sub

    ''' <summary>
    ''' ShowCursor is only copied. An audio device change restarts only audio. Frame rate, GPU or
    ''' AudioOnly changes restart everything, because those values are read when providers and
    ''' senders are created in the update thread.
    ''' </summary>
    Public Sub UpdateSettings(ByVal s As DesktopSettingsBase)

        If s.AudioDevice <> m_Settings.AudioDevice Then
            m_Settings.AudioDevice = s.AudioDevice
            StopAudio()
            StartAudio()
        End If

        If s.ShowCursor <> m_Settings.ShowCursor Then
            m_Settings.ShowCursor = s.ShowCursor
        End If

        If s.MaximumFrameRate <> m_Settings.MaximumFrameRate Or
            s.GPU <> m_Settings.GPU Or
            s.AudioOnly <> m_Settings.AudioOnly Then

            m_Settings.MaximumFrameRate = s.MaximumFrameRate
            m_Settings.GPU = s.GPU
            m_Settings.AudioOnly = s.AudioOnly

            [Stop]()
            Start()

        End If

    End Sub

    ''' <summary>
    ''' Picks the device whose Name exactly equals the configured name (the last match if several);
    ''' with no match the thread ends without capturing. Each captured block goes to every region's
    ''' sender in every set, so windows inside a display get its audio too.
    ''' </summary>
    Private Sub _AudioThread()
        Try
            Dim ap As AudioProviderBase = AudioProviderBase.Create()
            If ap IsNot Nothing Then
                Dim selectedDevice As AudioDevice = Nothing
                Dim devices As AudioDevice() = ap.GetDevices()
                If devices IsNot Nothing Then
                    For Each d As AudioDevice In devices
                        If String.Equals(d.Name, m_Settings.AudioDevice) Then selectedDevice = d
                    Next
                End If
                If selectedDevice IsNot Nothing Then
                    Using ac As AudioCaptureBase = ap.Create(selectedDevice)

                        Dim data As New AudioCaptureData()

                        Do While Not m_ExitAudioThread

                            Dim sets As CaptureSet() = m_Sets

                            If sets IsNot Nothing AndAlso sets.Length > 0 Then


                                If ac.Capture(data) = AudioCaptureResult.Completed Then

                                    If data.Samples > 0 Then

                                        For Each s In sets
                                            For Each r As CaptureRegion In s.Regions
                                                With r.Instance
                                                    SyncLock .AudioLock
                                                        If .Network IsNot Nothing Then
                                                            .Network.SendAudio(data.Data, data.SampleRate, data.Channels, data.Samples, .Network.GenerateAudioTimestamp(data.SampleRate, data.Samples))
                                                        End If
                                                    End SyncLock
                                                End With
                                            Next
                                        Next

                                    Else
                                        ' A completed capture with no samples backs off 5 ms
                                        ' instead of spinning.
                                        Threading.Thread.Sleep(5)
                                    End If

                                End If

                            Else
                                Threading.Thread.Sleep(1000)
                            End If

                        Loop
                    End Using
                End If
            End If
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' For each set with a capture object, grabs its rectangle once and fans the frame out to every
    ''' region whose sender has viewers, converting it into that instance's buffer.
    ''' </summary>
    Private Sub _CaptureThread()
        Try
            Dim data As New DesktopCaptureData
            Dim captureResult As DesktopCaptureResult = DesktopCaptureResult.Completed

            Do While Not m_ExitThread
                Dim sets As CaptureSet() = m_Sets
                If sets IsNot Nothing AndAlso sets.Length > 0 Then


                    ' Starts as Error and ends holding the result of the last set that had a
                    ' capture object; if no set had one, the 200 ms error sleep applies.
                    captureResult = DesktopCaptureResult.Error
                    Dim updated As Boolean = False

                    For Each s In sets

                        If s.Capture IsNot Nothing Then

                            captureResult = s.Capture.Capture(data, s.Rectangle)

                            If captureResult = DesktopCaptureResult.Completed Then

                                For Each r As CaptureRegion In s.Regions

                                    With r.Instance

                                        SyncLock .VideoLock

                                            ' Regions with no connected viewers are skipped, so no
                                            ' copy work is done for them.
                                            If .Network IsNot Nothing AndAlso .Network.Connections() > 0 Then

                                                Dim sub_ As Rectangle = r.SubRectangle
                                                ' Nothing compares equal to an empty rectangle, so
                                                ' display regions take the full captured frame size.
                                                If sub_ = Nothing Then
                                                    sub_ = New Rectangle(Point.Empty, data.Size)
                                                End If

                                                ' Source pixels are 4 bytes each: with stride 7680
                                                ' and a sub-rectangle at (100, 50), offset = 7680 ×
                                                ' 50 + 100 × 4 = 384400, applied to both the current
                                                ' and the previous frame.
                                                Dim offset As Integer = data.Stride * sub_.Y + sub_.X * 4
                                                Dim ptr As New IntPtr(data.Data.ToInt64 + offset)
                                                Dim ptrPrev As New IntPtr(data.DataPrev.ToInt64 + offset)
                                                ' The destination is tightly packed at the
                                                ' platform's bytes per pixel, which can differ from
                                                ' the 4-byte source.
                                                Dim destStride As Integer = sub_.Width * m_Utils.DestBytesPerPixel
                                                Dim len As Integer = destStride * sub_.Height

                                                ' The buffer only grows; a regrown buffer holds no
                                                ' prior pixels, so Clear is set to reset both sides.
                                                If len > .BufferLength Then
                                                    .CreateBuffer(len)
                                                    r.Clear = True
                                                End If

                                                If r.Clear Then
                                                    r.Clear = False
                                                    m_Utils.ClearDest(.Buffer, destStride, sub_.Size)
                                                    m_Utils.ClearRGBA(ptrPrev, data.Stride, sub_.Size)
                                                End If

                                                ' When CopyRGBA returns False the sender still gets
                                                ' a call with a zero pointer and the same size and
                                                ' stride, and the frame is not counted.
                                                If m_Utils.CopyRGBA(ptr, ptrPrev, data.Stride, .Buffer, destStride, sub_.Size) Then
                                                    .Network.SendVideo(.Buffer, sub_.Size, destStride, .Network.GenerateVideoTimestamp)
                                                    updated = True
                                                Else
                                                    .Network.SendVideo(IntPtr.Zero, sub_.Size, destStride, .Network.GenerateVideoTimestamp)
                                                End If

                                            End If

                                        End SyncLock

                                    End With

                                Next

                            End If

                        End If

                    Next

                    ' Any result other than RegionNotReady or Completed sleeps 200 ms;
                    ' RegionNotReady loops again at once; Completed either counts a frame or waits
                    ' one frame interval.
                    If captureResult <> DesktopCaptureResult.RegionNotReady And
                        captureResult <> DesktopCaptureResult.Completed Then

                        ' error
                        Threading.Thread.Sleep(200)
                    ElseIf captureResult = DesktopCaptureResult.Completed Then
                        If updated Then
                            m_FPS += 1
                        Else
                            WaitOneFrame()
                        End If
                    End If

                Else
                    Threading.Thread.Sleep(1000)
                End If
            Loop
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' At 30 fps, 1000 / 30 = 33.33 rounds to 33 and the thread sleeps 32 ms; at 60 fps, 16.67
    ''' rounds to 17 and it sleeps 16 ms. A rate of 0 or less skips the wait.
    ''' </summary>
    Private Sub WaitOneFrame()
        If m_Settings.MaximumFrameRate > 0 Then
            Dim frameTime As Long = CLng(CSng(1000 / m_Settings.MaximumFrameRate))
            Threading.Thread.Sleep(CInt(frameTime - 1))
        End If
    End Sub

    ''' <summary>
    ''' The value is returned before the Finally resets it, so each read gives the frames since the
    ''' previous read.
    ''' </summary>
    ReadOnly Property FPS As Integer
        Get
            Try
                Return m_FPS
            Finally
                m_FPS = 0
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The total viewer count across display and window senders from the last update pass.
    ''' </summary>
    ReadOnly Property Connections As Integer
        Get
            Return m_Connections
        End Get
    End Property

    ReadOnly Property ErrorLog As String
        Get
            SyncLock m_ErrorLog
                Return m_ErrorLog.ToString()
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' The provider is created per thread run, so restarting applies new GPU or AudioOnly settings
    ''' and rebuilds every display sender.
    ''' </summary>
    Private Sub _UpdateThread()
        Try
            Dim capture As DesktopProviderBase = Nothing
            If m_Settings.AudioOnly Then
                capture = New AudioOnlyCaptureProvider()
            Else
                ' The GPU setting is passed as the accelerated argument, which in HAL chooses DXGI
                ' over GDI; the gpu argument is always False here.
                capture = DesktopProviderBase.Create(False, m_Settings.GPU)
            End If

            If capture IsNot Nothing Then
                ' For example, a provider type named "DXGICaptureProvider" is reported as "DXGI".
                m_CaptureProvider = capture.GetType().Name.Replace("CaptureProvider", "")
            End If

            For Each d As DesktopDisplay In capture.GetDisplays()
                Dim disp As New CaptureInstance
                disp.Display = d
                disp.Capture = capture.Create(d, m_Settings)
                ' Display senders are named from the display's Name, for example "Display1" for
                ' index 0.
                disp.Network = NetworkSendBase.Create(d.Name(), m_Settings.MaximumFrameRate, m_OMT)
                disp.Window = Nothing
                disp.Rectangle = d.GetRectangle()
                m_Displays.Add(disp)
            Next

            Do While Not m_ExitThread

                Dim windows As DesktopWindow() = capture.GetWindows
                If windows IsNot Nothing Then
                    For Each w As DesktopWindow In windows
                        Dim found As Boolean = False
                        For Each c As CaptureInstance In m_Windows
                            If c.Window.UniqueID = w.UniqueID Then
                                found = True
                                Dim newRec As Rectangle = w.GetRectangle()
                                If newRec <> c.Rectangle Then
                                    ' A window that reports zero width or height keeps its
                                    ' previous rectangle.
                                    If newRec.Width > 0 And newRec.Height > 0 Then
                                        c.Rectangle = newRec
                                    End If
                                End If
                                Exit For
                            End If
                        Next
                        If Not found Then
                            Dim cap As New CaptureInstance
                            cap.Window = w
                            cap.Rectangle = w.GetRectangle
                            cap.Network = NetworkSendBase.Create(w.Name, m_Settings.MaximumFrameRate, m_OMT)
                            m_Windows.Add(cap)
                        End If
                    Next

                    ' Iterates backwards so RemoveAt does not shift unvisited entries.
                    For i As Integer = m_Windows.Count - 1 To 0 Step -1
                        Dim cap As CaptureInstance = m_Windows(i)
                        Dim found As Boolean = False
                        For Each w As DesktopWindow In windows
                            If w.UniqueID = cap.Window.UniqueID Then
                                found = True
                                Exit For
                            End If
                        Next
                        If Not found Then
                            m_Windows.RemoveAt(i)
                            ' Removed from the list first, so the next set array leaves it out;
                            ' the capture and audio threads may still hold the previous array,
                            ' which the locks in DisposeWindow guard against.
                            cap.DisposeWindow()
                        End If
                    Next
                End If


                Dim sets As New List(Of CaptureSet)
                Dim connections As Integer = 0
                For Each d As CaptureInstance In m_Displays

                    ' An invalidated display capture is recreated, and its rectangle is re-read
                    ' and aligned with ModRec.
                    If d.Capture.IsInvalid Then
                        d.Capture.Dispose()
                        d.Capture = capture.Create(d.Display, m_Settings)
                        Dim r As Rectangle = d.Display.GetRectangle
                        d.Rectangle = ModRec(r, r)
                    End If

                    Dim set_ As New CaptureSet
                    set_.Capture = d.Capture

                    Dim regs As New List(Of CaptureRegion)
                    ' A display with viewers grabs its whole rectangle, and windows inside it are
                    ' cut from that same frame.
                    If d.Network.Connections > 0 Then
                        ' no windows are needed
                        set_.Rectangle = d.Rectangle
                        Dim reg As New CaptureRegion(d, Nothing)
                        connections += d.Network.Connections
                        regs.Add(reg)

                    Else
                        ' calculate windows hull if present
                        Dim windowHull As New Rectangle()
                        ' Otherwise the grab is the union of viewed windows that lie fully inside
                        ' the display. For example, windows (100,100,200,100) and
                        ' (400,300,100,100) give (100,100,400,300). If there are none, the hull
                        ' stays empty and the set is dropped below.
                        For Each win As CaptureInstance In m_Windows
                            If win.Network.Connections > 0 Then
                                If d.Rectangle.Contains(win.Rectangle) Then
                                    If windowHull = Nothing Then
                                        windowHull = win.Rectangle
                                    Else
                                        windowHull = Rectangle.Union(windowHull, win.Rectangle)
                                    End If
                                End If
                            End If
                        Next
                        set_.Rectangle = ModRec(windowHull, d.Rectangle)
                    End If

                    ' windows inside a display
                    For Each win As CaptureInstance In m_Windows
                        If win.Network.Connections > 0 Then
                            If d.Rectangle.Contains(win.Rectangle) Then
                                ' At this point both rectangles are in screen coordinates, so
                                ' subtracting the set's origin makes the region relative to the
                                ' grabbed frame.
                                Dim subR As Rectangle = ModRec(win.Rectangle, d.Rectangle)
                                subR.X -= set_.Rectangle.X
                                subR.Y -= set_.Rectangle.Y
                                Dim reg As New CaptureRegion(win, subR)
                                connections += win.Network.Connections
                                regs.Add(reg)
                            End If
                        End If
                    Next

                    ' The set is made display-relative only after the regions are computed,
                    ' because the regions above subtracted its screen-space origin.
                    set_.Rectangle.X -= d.Rectangle.X
                    set_.Rectangle.Y -= d.Rectangle.Y

                    ' A display with no viewers and no viewed windows gets no set, so the capture
                    ' thread does nothing for it.
                    If regs.Count > 0 Then
                        set_.Regions = regs.ToArray
                        sets.Add(set_)
                    End If

                Next
                m_Sets = sets.ToArray
                m_Connections = connections

                ' The one-second pause is split into two 500 ms sleeps with an exit check between
                ' them, so Stop is not held up for the full second.
                For i As Integer = 1 To 2
                    If m_ExitThread Then
                        Exit Do
                    End If
                    Threading.Thread.Sleep(500)
                Next

            Loop

            ' dispose all
            For Each d As CaptureInstance In m_Displays
                d.DisposeAll()
            Next
            m_Displays.Clear()
            For Each c As CaptureInstance In m_Windows
                c.DisposeAll()
            Next
            m_Windows.Clear()
            m_Sets = Nothing
        Catch ex As Exception
            WriteLog(ex.ToString)
        End Try
    End Sub

    Private Sub WriteLog(ByVal message As String)
        SyncLock m_ErrorLog
            m_ErrorLog.AppendLine(message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Rounds width and height up to a multiple of PixelAlign, then takes one step off a side that
    ''' overruns the container. With an align of 16, width 1910 becomes 1920; at x = 0 in a
    ''' container ending at 1915 it drops to 1904.
    ''' </summary>
    Private Function ModRec(ByVal rec As Rectangle, ByVal containerRec As Rectangle) As Rectangle
        Dim i As Integer = m_Utils.PixelAlign
        While rec.Width Mod i <> 0
            rec.Width += 1
        End While
        While rec.Height Mod i <> 0
            rec.Height += 1
        End While
        If rec.Right > containerRec.Right Then
            rec.Width -= i
        End If
        If rec.Bottom > containerRec.Bottom Then
            rec.Height -= i
        End If

        Return rec
    End Function


End Class
