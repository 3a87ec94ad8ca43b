Imports zaldeTix.vMixCodecLibrary

''' <summary>
''' Decodes queued packets on its own thread and raises FrameArrived, SamplesArrived and Completed
''' from that thread. Data packets, flushes, end of stream and preroll markers are handled strictly
''' in queue order.
''' </summary>
Public Class VCMediaStream
    Inherits VCBase

    ''' <summary>
    ''' One queue entry. Flags picks the action, Value carries the start time for a flush, and
    ''' Packet holds native data only when Flags is None.
    ''' </summary>
    Private Class DecodePacket
        Public Flags As VCMediaPacketFlags
        Public Value As Long

        Public Packet As FFPacket

    End Class

    Private m_PacketQueue As Queue(Of DecodePacket)
    Private WithEvents m_DecodeThread As VCThread

    Private m_StreamType As FFStreamType
    Private m_StreamInfo As FFStreamInfo
    Private m_Instance As IntPtr

    ''' <summary>
    ''' Long.MinValue means no start time yet, so every decoded frame with a timestamp passes the
    ''' start-time check until the first flush.
    ''' </summary>
    Private m_StartTime As Long = Long.MinValue
    Public Event FrameArrived(ByVal sender As Object, ByVal e As FrameArrivedEventArgs)
    Public Event SamplesArrived(ByVal sender As Object, ByVal e As SamplesArrivedEventArgs)
    Public Event Completed(ByVal sender As Object, ByVal e As EventArgs)

    Private m_State As VCMediaState = VCMediaState.Stopped
    ''' <summary>
    ''' Gets the state of the stream.
    ''' </summary>
    Public ReadOnly Property State() As VCMediaState
        Get
            Return m_State
        End Get

    End Property

    ''' <summary>
    ''' Video streams begin in preroll so that one frame can be decoded and shown before the first
    ''' state change.
    ''' </summary>
    Private m_PreRoll As Boolean = False

    Private m_FrameFormat As Integer
    Private m_FrameSize As VCSize
    Private m_FrameConverter As FFScaler
    Private m_FramePool As FFFramePool
    ''' <summary>
    ''' Frames that need pixel conversion are always converted to this format.
    ''' </summary>
    Private m_FramePoolFormat As VCVideoFormat = VCVideoFormat.UYVY

    Private m_SampleConverter As New FFSampleConverter

    Public Sub New(instance As IntPtr, streamType As FFStreamType, streamInfo As FFStreamInfo)
        m_Instance = instance
        m_StreamType = streamType
        m_StreamInfo = streamInfo
        If m_StreamType = FFStreamType.Video Then
            m_PreRoll = True
        End If

        m_PacketQueue = New Queue(Of DecodePacket)

        m_DecodeThread = New VCThread
        ' The thread calls DecodeProc again each time it returns, until the stream is disposed.
        m_DecodeThread.StartThread(AddressOf DecodeProc, Nothing)


    End Sub
    Protected Overrides Sub DisposeInternal()

        If m_DecodeThread IsNot Nothing Then
            ' The thread is stopped first so no decode pass is still using the queue, converter or
            ' pool while they are disposed.
            m_DecodeThread.Dispose()
            m_DecodeThread = Nothing
        End If
        If m_PacketQueue IsNot Nothing Then
            For Each p As DecodePacket In m_PacketQueue
                If p.Flags = VCMediaPacketFlags.None Then
                    FF_ReturnPacket(m_Instance, p.Packet)
                End If
            Next
            m_PacketQueue.Clear()
        End If

        If m_FrameConverter IsNot Nothing Then
            m_FrameConverter.Dispose()
            m_FrameConverter = Nothing
        End If
        If m_FramePool IsNot Nothing Then
            m_FramePool.Dispose()
            m_FramePool = Nothing
        End If

        If m_SampleConverter IsNot Nothing Then
            m_SampleConverter.Dispose()
            m_SampleConverter = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Protected Sub OnFrameArrived(ByVal f As VCFrame)
        RaiseEvent FrameArrived(Me, New FrameArrivedEventArgs(f))
    End Sub
    Protected Sub OnSamplesArrived(ByVal s As VCSample)
        RaiseEvent SamplesArrived(Me, New SamplesArrivedEventArgs(s))
    End Sub
    Protected Sub OnCompleted()
        m_State = VCMediaState.Completed
        RaiseEvent Completed(Me, EventArgs.Empty)
    End Sub

    Private Sub DecodeProc()
        Dim errCode As Integer = 0
        ' Blocks until QueuePacket or ChangeState signals, then handles entries until one must
        ' wait or the queue is empty.
        m_DecodeThread.WaitForData()

        Do While m_DecodeThread.IsThreadExited = False

            Dim pItem As DecodePacket = Nothing
            SyncLock m_PacketQueue
                If m_PacketQueue.Count > 0 Then
                    pItem = m_PacketQueue.Peek()
                    ' A data packet stays at the head of the queue, and the pass ends, unless the
                    ' stream is prerolling or its state is Running. Control entries are always
                    ' taken.
                    If pItem.Flags = VCMediaPacketFlags.None Then
                        If m_PreRoll = False And m_State <> VCMediaState.Running Then
                            Exit Do
                        End If
                    End If

                    pItem = m_PacketQueue.Dequeue()
                End If
            End SyncLock
            ' An empty queue ends this pass; the next call waits for a new signal.
            If pItem Is Nothing Then
                Exit Do
            End If

            If pItem.Flags = VCMediaPacketFlags.Flush Then
                ' Resets the decoder for a seek. The new start time drops frames that come before
                ' it, and the flush also ends any pending preroll.
                errCode = FF_FlushCodec(m_Instance, m_StreamType)
                m_StartTime = ConvertFromFFTimestamp(pItem.Value)
                m_PreRoll = False
            ElseIf pItem.Flags = VCMediaPacketFlags.EOF Then
                '' Send a NULL packet to the decoder to flush
                FF_WritePacket(m_Instance, m_StreamType, IntPtr.Zero, 0, 0, 0, 0)
                ' The null packet tells the decoder to emit its buffered frames; they are drained
                ' before Completed is raised.
                ReadAllFrames()
                OnCompleted()
            ElseIf pItem.Flags = VCMediaPacketFlags.PreRoll Then
                m_PreRoll = True
            Else
                errCode = FF_WritePacket(m_Instance, m_StreamType, pItem.Packet.Buffer, 0, pItem.Packet.Length, pItem.Packet.PTS, pItem.Packet.DTS)
                ' The packet goes back to the native side whether or not the write succeeded.
                FF_ReturnPacket(m_Instance, pItem.Packet)
                If errCode <> 0 Then
                    ' The exception leaves DecodeProc and ends the decode thread, which then
                    ' raises ThreadException.
                    Throw New VCException("Stream.WritePacketFailed: " & errCode)
                End If
                ReadAllFrames()

            End If
        Loop
    End Sub

    ''' <summary>
    ''' Wakes the decode thread so that held data packets are checked again under the new state.
    ''' </summary>
    Public Sub ChangeState(ByVal newState As VCMediaState)
        m_State = newState
        m_DecodeThread.SetDataReady()
    End Sub

    ''' <summary>
    ''' Adds one frame of the current size and format whenever the pool has none queued.
    ''' </summary>
    Private Function GetPoolFrame() As FFFrame
        '' Get a framebuffer
        If m_FramePool.QueueCount = 0 Then
            m_FramePool.AddNewFrame(m_FrameSize, m_FramePoolFormat, m_StreamInfo.FrameRate.ToInterval)
        End If

        Return CType(m_FramePool.GetFrame, FFFrame)
    End Function

    Private Function ConvertFrame(ByVal f As vMixCodecLibrary.FFFrame) As FFFrame

        Dim sz As New VCSize(f.Width, f.Height)
        '' Check if the size/format changed and if so we need to rebuild the convert
        If m_FrameSize <> sz Or m_FrameFormat <> f.Format Then
            If FFPixelFormatRequiresConversion(f.Format) Then
                If m_FrameConverter IsNot Nothing Then
                    m_FrameConverter.Dispose()
                    m_FrameConverter = Nothing
                End If
                m_FrameConverter = New FFScaler(sz, f.Format, _
                                                sz, GetFFPixelFormat(m_FramePoolFormat))
                If m_FramePool IsNot Nothing Then
                    m_FramePool.Dispose()
                End If
                m_FramePool = New FFFramePool(sz, m_FramePoolFormat, m_StreamInfo.FrameRate.ToInterval, 1)

            ElseIf m_FrameConverter IsNot Nothing Then
                m_FrameConverter.Dispose()
                m_FrameConverter = Nothing
            End If
            m_FrameSize = sz
            m_FrameFormat = f.Format
        End If

        Dim vcFrame As FFFrame
        ' With a converter, the pixels are copied into a pool frame and the native frame is
        ' returned at once. Otherwise the native frame itself is wrapped.
        If m_FrameConverter IsNot Nothing Then
            vcFrame = GetPoolFrame()
            '' Set the metadata on the VC Frame.
            vcFrame.CopyMetaDataFrom(f)
            ''Do the conversion
            m_FrameConverter.Process(f.Data, f.Stride, 0, f.Height, vcFrame.NativeFrame.Data, vcFrame.NativeFrame.Stride)
            '' Return the AV Frame.
            FF_ReturnFrame(m_Instance, f)

        Else
            vcFrame = New FFFrame(f, m_StreamInfo.FrameRate.ToInterval, m_Instance)

        End If

        Return vcFrame
    End Function

    Private Sub ReadAllFrames()
        ' One native frame structure is reused for every decode call in this drain.
        Dim f As New vMixCodecLibrary.FFFrame
        Dim res As Integer = 0
        ' Runs while prerolling or until the state is Completed. After OnCompleted this loop does
        ' nothing unless preroll is set.
        Do While (m_PreRoll Or m_State <> VCMediaState.Completed)
            res = FF_DecodeFrame(m_Instance, m_StreamType, f)
            ' -300 and -44 end the drain normally. Any other nonzero result throws.
            If res = -300 Or res = -44 Then
                Exit Do

            ElseIf res = 0 Then
                '' Check that a pts has been set.  If it "wasn't set or is not set, then dont use it.
                If f.PTS <> Long.MinValue Then
                    '' Convert the "vMix" timestamp back to a VC timestamp
                    f.PTS = ConvertTimestamp(f.PTS, m_StreamInfo.TimeBase)

                    '' Sometimes a frame from a different time is returned if we just seeked to a time.
                    '' We only want to return frames AFTER the start time.
                    If f.PTS >= m_StartTime Then

                        If m_StreamType = FFStreamType.Video Then
                            Dim c As FFFrame = ConvertFrame(f)

                            '' Tell the world we have a frame
                            OnFrameArrived(c)

                            ' Preroll ends after the first video frame at or after the start time
                            ' has been delivered.
                            If m_PreRoll Then
                                m_PreRoll = False
                                Exit Do
                            End If

                        ElseIf m_StreamType = FFStreamType.Audio Then
                            '' Convert the frame to samples
                            Dim s As VCSample = m_SampleConverter.Process(f)

                            '' Return the AV Frmae
                            FF_ReturnFrame(m_Instance, f)

                            '' Tell the world hez samplez
                            OnSamplesArrived(s)
                        End If

                    Else
                        ' Frames before the start time go straight back to the decoder without
                        ' raising an event.
                        FF_ReturnFrame(m_Instance, f)
                    End If
                Else
                    FF_ReturnFrame(m_Instance, f)
                End If

            Else
                Throw New VCException("Stream.DecodeFrameFailed: " & res)
            End If
        Loop

    End Sub


    ''' <summary>
    ''' Gets how many packets are currently in the queue
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_PacketQueue.Count
        End Get
    End Property

    Private Sub QueuePacket(flags As VCMediaPacketFlags, ByVal p As FFPacket, ByVal value As Long)
        ' This lock is shared with the decode thread's peek and dequeue, so entries never change
        ' under it.
        SyncLock m_PacketQueue
            Dim i As New DecodePacket
            i.Flags = flags
            i.Packet = p
            i.Value = value
            m_PacketQueue.Enqueue(i)
        End SyncLock
        ' Signalled outside the lock; the auto-reset event wakes one wait even if it is set before
        ' the wait starts.
        m_DecodeThread.SetDataReady()

    End Sub
    ''' <summary>
    ''' Flushes the decoder.  This function should be used if you are seeking to a different point in the media.
    ''' </summary>
    ''' <param name="newStartTime">The new position in the file in VC timebase.</param>
    Public Sub SendFlush(ByVal newStartTime As Long)
        ' Only data entries hold native packets, so only those are returned. Control entries carry
        ' an empty FFPacket.
        SyncLock m_PacketQueue
            '' return all packets the stream has
            For Each f As DecodePacket In m_PacketQueue
                If f.Flags = VCMediaPacketFlags.None Then
                    FF_ReturnPacket(m_Instance, f.Packet)
                End If
            Next
            m_PacketQueue.Clear()
        End SyncLock

        ' Queued after the clear, so the flush is the first entry the decode thread sees.
        QueuePacket(VCMediaPacketFlags.Flush, New FFPacket, newStartTime)

    End Sub
    ''' <summary>
    ''' Marks the stream as completed.
    ''' </summary>
    Public Sub SendEOF()
        ' Makes the decode thread drain the decoder and raise Completed.
        QueuePacket(VCMediaPacketFlags.EOF, New FFPacket, 0)
    End Sub
    ''' <summary>
    ''' Queues the packet to be processed
    ''' </summary>
    Public Sub SendPacket(ByVal p As FFPacket)
        QueuePacket(VCMediaPacketFlags.None, p, 0)
    End Sub
    ''' <summary>
    ''' Decodes a packet and toss away the output in order to set the decoder into the correct state.
    ''' </summary>
    Public Sub SendPreRoll()
        ' Ignored while Stopped.
        If m_State <> VCMediaState.Stopped Then
            QueuePacket(VCMediaPacketFlags.PreRoll, New FFPacket, 0)
        End If
    End Sub

    Private Sub m_DecodeThread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_DecodeThread.ThreadException
        OnThreadException(e.Exception, "Stream.DecodeThread")
        OnCompleted()
    End Sub

    ''' <summary>
    ''' None marks a data packet; the other values are control markers with no packet data.
    ''' </summary>
    Public Enum VCMediaPacketFlags As Integer
        None = 0
        EOF = 1
        Flush = 2
        PreRoll = 3
    End Enum
End Class
