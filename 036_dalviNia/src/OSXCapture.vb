' Captures a region of a macOS display through a Core Graphics display stream that runs on a
' dedicated thread. That thread creates the stream, attaches it to its own run loop, and spins the
' loop until stopped. Each completed frame is copied by _FrameArrived into the current BufferSet,
' which then signals m_Wait. Capture waits for that signal, hands both buffers to the caller and
' swaps them. When the frame size or stride changes, a new BufferSet replaces the old one, which
' is queued and freed by the next Capture or at dispose.
Imports System.Threading
Imports System.Runtime.InteropServices

Public Class OSXCapture
    Inherits DesktopCaptureBase

    ''' <summary>
    ''' Two unmanaged frame buffers, each Stride * Size.Height bytes. Buffer receives the newest
    ''' frame and BufferPrev holds the one before. The object itself is the lock shared by the frame
    ''' copy and the swap in Capture.
    ''' </summary>
    Private Class BufferSet

        Public Buffer As IntPtr
        Public BufferPrev As IntPtr
        Public Stride As Integer
        Public Size As Size

    End Class

    ''' <summary>
    ''' Block-invoke signature: the native side passes the block literal first, then the stream's
    ''' frame arguments.
    ''' </summary>
    <UnmanagedFunctionPointer(CallingConvention.StdCall)>
    Public Delegate Sub DisplayStreamCallback(ByRef block As OSXHelpers.BlockLiteral, status As CG.CGDisplayStreamFrameStatus, displayTime As System.UInt64, frameSurface As IntPtr, updateRef As IntPtr)

    Private m_Thread As Thread
    ''' <summary>
    ''' Kept in a field so the delegate stays alive while native code holds its function pointer.
    ''' </summary>
    Private m_Callback As DisplayStreamCallback
    Private m_Block As OSXHelpers.BlockLiteral = New OSXHelpers.BlockLiteral
    ''' <summary>
    ''' Set by a Stopped frame status or by _DestroyDisplayStreamThread. It ends the run loop in
    ''' _DisplayStreamThread.
    ''' </summary>
    Private m_Stopped As Boolean
    Private m_DisplayStream As IntPtr = IntPtr.Zero
    Private m_DisplayRunLoop As IntPtr = IntPtr.Zero
    Private m_DisplayRunLoopMode As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Auto-reset, so each frame signal releases one waiting Capture.
    ''' </summary>
    Private m_Wait As AutoResetEvent
    Private Const ARGB = 1111970369  ' FourCC values
    Private m_Rectangle As CGRect
    Private m_BufferSet As BufferSet
    ''' <summary>
    ''' Replaced buffer sets, filled by the frame callback and emptied under the same lock by
    ''' ClearBufferQueue.
    ''' </summary>
    Private m_BufferQueue As Queue(Of BufferSet) = New Queue(Of BufferSet)
    ''' <summary>
    ''' Core Foundation objects created for the stream properties, released right after the stream
    ''' is created.
    ''' </summary>
    Private m_DictionaryObjects As List(Of IntPtr) = New List(Of IntPtr)

    Public Sub New(d As DesktopDisplay, s As DesktopSettingsBase)
        MyBase.New(d, s)

        m_Wait = New AutoResetEvent(False)
        ' Implicit cast: the display passed in must be an OSXDisplay.
        Dim o As OSXDisplay = d
        m_Rectangle = CG.CGDisplayBounds(o.DisplayID)
        _CreateDisplayStreamThread()

    End Sub

    Private Sub ClearBufferQueue()
        SyncLock m_BufferQueue
            Do While m_BufferQueue.Count > 0
                Dim obj As BufferSet = m_BufferQueue.Dequeue
                ClearBufferSet(obj)
            Loop
        End SyncLock
    End Sub

    Private Sub ClearBufferSet(ob As BufferSet)
        If ob Is Nothing = False Then
            ' Pointers are reset to Zero after freeing, so clearing the same set twice frees
            ' nothing twice.
            If ob.Buffer = IntPtr.Zero = False Then
                Marshal.FreeHGlobal(ob.Buffer)
                ob.Buffer = IntPtr.Zero
            End If
            If ob.BufferPrev = IntPtr.Zero = False Then
                Marshal.FreeHGlobal(ob.BufferPrev)
                ob.BufferPrev = IntPtr.Zero
            End If
        End If
    End Sub

    Public Overrides Function Capture(ByRef d As DesktopCaptureData, ByVal r As Rectangle) As DesktopCaptureResult

        ' An empty rectangle keeps the current region. Any other rectangle, even one that only
        ' moves the origin, restarts the stream thread.
        If r <> Rectangle.Empty Then
            Dim x As CGRect
            x.origin.X = r.X
            x.origin.Y = r.Y
            x.size.Width = r.Width
            x.size.Height = r.Height
            If (x <> m_Rectangle) Then
                _DestroyDisplayStreamThread()
                m_Rectangle = x
                _CreateDisplayStreamThread()
                Return DesktopCaptureResult.RegionNotReady
            End If
        End If

        ' 33 ms is about one frame at the 30 fps minimum frame time set for the stream.
        If m_Wait.WaitOne(33) Then
            Dim b = m_BufferSet
            If b Is Nothing = False Then
                ' Queued sets are no longer current, so they can be freed here on the capturing
                ' side.
                ClearBufferQueue()
                If (b.Buffer = IntPtr.Zero) Then Return DesktopCaptureResult.RegionNotReady
                ' The frame is accepted when its size matches the request, or when no region was
                ' given.
                If (r.Size = b.Size) Or (r = Rectangle.Empty) Then
                    SyncLock b
                        d.Stride = b.Stride
                        d.Data = b.Buffer
                        d.DataPrev = b.BufferPrev
                        d.Size = b.Size
                        ' The callback always writes into Buffer. After the swap, the next frame
                        ' lands in the memory just handed out as DataPrev, and the memory handed
                        ' out as Data becomes BufferPrev.
                        Dim ptr As IntPtr = b.BufferPrev
                        b.BufferPrev = b.Buffer
                        b.Buffer = ptr
                    End SyncLock
                    Return DesktopCaptureResult.Completed
                Else
                    Return DesktopCaptureResult.RegionNotReady
                End If
            End If
        End If
        Return DesktopCaptureResult.RegionNotReady

    End Function

    ''' <summary>
    ''' Runs on the stream thread. The run loop fetched below belongs to that thread, which
    ''' _DisplayStreamThread then runs.
    ''' </summary>
    Private Sub _CreateDisplayStream()

        m_Callback = AddressOf _FrameArrived
        m_Block = New OSXHelpers.BlockLiteral
        m_Block.SetupBlock(Marshal.GetFunctionPointerForDelegate(m_Callback))
        m_Stopped = False

        Dim o As OSXDisplay = m_Display
        Dim r As CGRect = m_Rectangle
        Dim displayID As UInt32 = o.DisplayID
        Dim w As Integer = r.Width
        Dim h As Integer = r.Height
        Dim properties As IntPtr = _CreateDisplayStreamDictionary(displayID, r)
        If properties = IntPtr.Zero = False Then
            ' Output width and height equal the source rectangle, so frames arrive at the captured
            ' size.
            m_DisplayStream = CG.CGDisplayStreamCreate(displayID, w, h, ARGB, properties, m_Block)
            ' The dictionary retained its keys and values, so the creation references are dropped
            ' here.
            CG.CFRelease(properties)
            For Each obj As IntPtr In m_DictionaryObjects
                CG.CFRelease(obj)
            Next
            m_DictionaryObjects.Clear()
            If m_DisplayStream = IntPtr.Zero = False Then
                Dim rl As IntPtr = CG.CFRunLoopGetCurrent
                If rl = IntPtr.Zero = False Then
                    m_DisplayRunLoop = CG.CGDisplayStreamGetRunLoopSource(m_DisplayStream)
                    If m_DisplayRunLoop = IntPtr.Zero = False Then
                        Const MODE_NAME = "kCFRunLoopDefaultMode"
                        ' The mode string is used both to add the source and to run the loop, and
                        ' is released in _DestroyDisplayStream.
                        m_DisplayRunLoopMode = CG.CFStringCreateWithCharacters(IntPtr.Zero, MODE_NAME, New IntPtr(MODE_NAME.Length))
                        If m_DisplayRunLoopMode = IntPtr.Zero = False Then
                            CG.CFRunLoopAddSource(rl, m_DisplayRunLoop, m_DisplayRunLoopMode)
                            Dim err As Integer = CG.CGDisplayStreamStart(m_DisplayStream)
                        End If
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds a mutable dictionary holding the source rectangle, cursor display on, and a minimum
    ''' frame time. Each created entry is recorded in m_DictionaryObjects, and the caller releases
    ''' the returned dictionary.
    ''' </summary>
    Private Function _CreateDisplayStreamDictionary(display As System.UInt32, rect As CGRect) As IntPtr
        ' With the CF type callbacks, keys match by string value and the dictionary retains
        ' keys and values until it is released.
        Const CORE_FOUNDATION = "/System/Library/Frameworks/CoreFoundation.framework/CoreFoundation"
        Dim dict As IntPtr = CG.CFDictionaryCreateMutable(IntPtr.Zero, 0, OSXHelpers.Dlfcn.GetSymbol(CORE_FOUNDATION, "kCFTypeDictionaryKeyCallBacks"), OSXHelpers.Dlfcn.GetSymbol(CORE_FOUNDATION, "kCFTypeDictionaryValueCallBacks"))
        If dict = IntPtr.Zero = False Then
            Dim key As IntPtr
            Dim rectDict As IntPtr = CG.CGRectCreateDictionaryRepresentation(rect)
            If rectDict = IntPtr.Zero = False Then
                m_DictionaryObjects.Add(rectDict)
                Const KEY_RECT = "kCGDisplayStreamSourceRect"
                key = CG.CFStringCreateWithCharacters(IntPtr.Zero, KEY_RECT, New IntPtr(KEY_RECT.Length))
                If key = IntPtr.Zero = False Then
                    m_DictionaryObjects.Add(key)
                    CG.CFDictionarySetValue(dict, key, rectDict)
                End If
            End If
            Const KEY_SHOW_CURSOR = "kCGDisplayStreamShowCursor"
            Dim keyShowCursor As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, KEY_SHOW_CURSOR, New IntPtr(KEY_SHOW_CURSOR.Length))
            If keyShowCursor = IntPtr.Zero = False Then
                m_DictionaryObjects.Add(keyShowCursor)
                CG.CFDictionarySetValue(dict, keyShowCursor, OSXHelpers.Dlfcn.CFBooleanTrue)
            End If
            Const KEY_MINIMUM_FRAME_TIME = "kCGDisplayStreamMinimumFrameTime"
            Dim key_minimumFrameTime As IntPtr = CG.CFStringCreateWithCharacters(IntPtr.Zero, KEY_MINIMUM_FRAME_TIME, New IntPtr(KEY_MINIMUM_FRAME_TIME.Length))
            If key_minimumFrameTime = IntPtr.Zero = False Then
                m_DictionaryObjects.Add(key_minimumFrameTime)
                ' 1/30 s is about 0.0333 s, which caps delivery at 30 frames per second.
                Dim minimumFrameTime30fps As Single = CSng(1 / 30)
                Dim minimumFrameTime As IntPtr = CG.CFNumberCreate(IntPtr.Zero, CG.CFNumberType.kCFNumberFloatType, minimumFrameTime30fps)
                If minimumFrameTime = IntPtr.Zero = False Then
                    m_DictionaryObjects.Add(minimumFrameTime)
                    CG.CFDictionarySetValue(dict, key_minimumFrameTime, minimumFrameTime)
                End If
            End If
        End If
        Return dict
    End Function

    ''' <summary>
    ''' Runs on the stream thread after its loop ends, so CFRunLoopGetCurrent returns the same run
    ''' loop the source was added to. Teardown happens only when the stop call returns 0.
    ''' </summary>
    Private Sub _DestroyDisplayStream()
        If m_DisplayStream = IntPtr.Zero = False Then
            If CG.CGDisplayStreamStop(m_DisplayStream) = 0 Then
                If m_DisplayRunLoop = IntPtr.Zero = False Then
                    Dim rl As IntPtr = CG.CFRunLoopGetCurrent
                    If rl = IntPtr.Zero = False Then
                        CG.CFRunLoopRemoveSource(rl, m_DisplayRunLoop, m_DisplayRunLoopMode)
                        m_DisplayRunLoop = IntPtr.Zero
                        CG.CFRelease(m_DisplayRunLoopMode)
                        m_DisplayRunLoopMode = IntPtr.Zero
                    End If
                End If
                CG.CFRelease(m_DisplayStream)
                m_DisplayStream = IntPtr.Zero
            End If
        End If
    End Sub

    Private Sub _FrameArrived(ByRef block As OSXHelpers.BlockLiteral, status As CG.CGDisplayStreamFrameStatus, displayTime As System.UInt64, frameSurface As IntPtr, updateRef As IntPtr)

        If status = CG.CGDisplayStreamFrameStatus.kCGDisplayStreamFrameStatusFrameComplete Then
            If frameSurface = IntPtr.Zero = False Then
                ' Lock option 1 is the read-only lock, matched by the unlock below.
                Dim err As Integer = CG.IOSurfaceLock(frameSurface, 1, IntPtr.Zero)
                If err = 0 Then
                    Dim baseAddress As IntPtr = CG.IOSurfaceGetBaseAddress(frameSurface)
                    If baseAddress = IntPtr.Zero = False Then
                        Dim stride As Integer = CG.IOSurfaceGetBytesPerRow(frameSurface)
                        Dim frameSize As New Size(CG.IOSurfaceGetWidth(frameSurface).ToInt32, CG.IOSurfaceGetHeight(frameSurface).ToInt32)
                        ' m_BufferSet is read once, and that set is reused only if both size and
                        ' stride still match.
                        Dim setExisting As BufferSet = m_BufferSet
                        If setExisting Is Nothing = False Then
                            If frameSize <> setExisting.Size Then GoTo create
                            If stride <> setExisting.Stride Then GoTo create
                            GoTo copy
                        End If

create:
                        Dim setNew As New BufferSet
                        ' For example, a 1920x1080 frame with stride 7680 allocates 7680 * 1080 =
                        ' 8,294,400 bytes per buffer.
                        setNew.Buffer = Marshal.AllocHGlobal(stride * frameSize.Height)
                        setNew.BufferPrev = Marshal.AllocHGlobal(stride * frameSize.Height)
                        setNew.Stride = stride
                        setNew.Size = frameSize
                        ' The new set is published before the old one is queued, so Capture never
                        ' picks up a set that is waiting to be freed.
                        m_BufferSet = setNew
                        If setExisting Is Nothing = False Then
                            SyncLock m_BufferQueue
                                m_BufferQueue.Enqueue(setExisting)
                            End SyncLock
                        End If
                        setExisting = setNew

copy:
                        SyncLock setExisting
                            LIBC.memcpy(setExisting.Buffer, baseAddress, New IntPtr(stride * frameSize.Height))
                        End SyncLock
                        ' Signalled only after the copy finishes, so a woken Capture sees the
                        ' complete frame.
                        m_Wait.Set()
                    End If
                    CG.IOSurfaceUnlock(frameSurface, 1, IntPtr.Zero)
                End If
            End If
        ElseIf status = CG.CGDisplayStreamFrameStatus.kCGDisplayStreamFrameStatusStopped Then
            m_Stopped = True
        End If

    End Sub

    Private Sub _CreateDisplayStreamThread()
        m_Stopped = False
        m_Thread = New Thread(AddressOf _DisplayStreamThread)
        m_Thread.Start()
    End Sub

    ''' <summary>
    ''' A successful stop ends the loop through the Stopped status in _FrameArrived. A failed stop,
    ''' or no stream, sets the flag directly. The thread reference is dropped after at most 2 s even
    ''' if the thread is still running.
    ''' </summary>
    Private Sub _DestroyDisplayStreamThread()
        If m_Thread Is Nothing = False Then
            If m_DisplayStream = IntPtr.Zero = False Then
                If CG.CGDisplayStreamStop(m_DisplayStream) <> 0 Then m_Stopped = True
            Else
                m_Stopped = True
            End If
            m_Thread.Join(2000)
            m_Thread = Nothing
        End If
    End Sub

    Private Sub _DisplayStreamThread()
        Try
            _CreateDisplayStream()
            Do While m_Stopped = False
                ' Runs the loop for up to 1 s, returning after one source is handled, so m_Stopped
                ' is rechecked at least once per second.
                CG.CFRunLoopRunInMode(m_DisplayRunLoopMode, 1.0, True)
            Loop
            ' Any exception from setup, the loop or teardown ends the thread silently.
            _DestroyDisplayStream()
        Catch ex As Exception

        End Try

    End Sub

    Protected Overrides Sub DisposeInternal()
        ' The thread is stopped before the buffers are freed, so no frame copy can write into
        ' released memory.
        _DestroyDisplayStreamThread()
        If m_BufferSet Is Nothing = False Then
            ClearBufferSet(m_BufferSet)
            m_BufferSet = Nothing
        End If
        If m_BufferQueue Is Nothing = False Then ClearBufferQueue()
        MyBase.DisposeInternal()
    End Sub

End Class
