' Opens a media file through a native FF_ instance, optionally bound to a D3D9 device manager, and
' runs a demux thread that reads packets and routes them by stream index to a video and/or audio
' VCMediaStream. Seek requests are queued as messages that the demux thread handles before
' reading. Reading pauses once every present stream holds enough packets and stops at end of file,
' after which the streams get EOF. Stream events are re-raised as this object's own, and Completed
' fires once every present stream has completed.
Option Strict Off

Imports zaldeTix.vMixCodecLibrary
Imports System.Threading

Public Class VCMediaFile
    Inherits VCBase

    ''' <summary>
    ''' Set to zero after every destroy, so DisposeInternal only destroys a live instance.
    ''' </summary>
    Private m_Instance As IntPtr
    Private m_Info As FFInputInfo

    ''' <summary>
    ''' Value holds a seek target already converted to FF units and offset by the file's start time.
    ''' </summary>
    Private Class VCMediaMessage
        Public MessageType As VCMediaMessageType
        Public Value As Long
    End Class

    Private WithEvents m_Demux As VCThread

    ''' <summary>
    ''' Shared by callers and the demux thread and guarded by locking on the queue itself.
    ''' </summary>
    Private m_Messages As Queue(Of VCMediaMessage)

    Private WithEvents m_VideoStream As VCMediaStream
    Private WithEvents m_AudioStream As VCMediaStream

    ''' <summary>
    ''' Reading continues while either present stream is below its count.
    ''' </summary>
    Private Const VIDEO_COUNT As Integer = 30
    Private Const AUDIO_COUNT As Integer = 50

    ''' <summary>
    ''' Becomes Running after a successful seek and Completed at end of file; while it is Completed,
    ''' the demux thread reads no packets.
    ''' </summary>
    Private m_State As VCMediaState

    Public Event FrameArrived(sender As Object, e As FrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As SamplesArrivedEventArgs)
    Public Event Completed(sender As Object, e As EventArgs)

    Private Enum VCMediaMessageType
        None = 0
        Seek = 10
    End Enum

    ''' <summary>
    ''' Exposes one plane of a native frame by its pointer; locking returns that pointer and
    ''' unlocking does nothing.
    ''' </summary>
    Private Class MediaBuffer
        Inherits VCBuffer

        Private m_Buffer As IntPtr
        Private m_Length As Integer

        Public Sub New(f As vMixCodecLibrary.FFFrame, index As Integer)
            m_Buffer = f.Data(index)
            ' For example, a stride of 1920 and a height of 1080 give a length of 2,073,600 bytes.
            m_Length = f.Stride(index) * f.Height
        End Sub

        Public Overrides ReadOnly Property CurrentLength As Integer
            Get
                Return m_Length
            End Get
        End Property

        Public Overrides Sub UnlockBuffer()
        End Sub

        Public Overrides Sub SetCurrentLength(lng As Integer)
            m_Length = lng
        End Sub

        Public Overrides Function LockBuffer() As IntPtr
            Return m_Buffer
        End Function
    End Class

    ''' <summary>
    ''' Adapts a native frame to VCFrame: Timestamp reads and writes the frame's PTS, Duration is
    ''' always 0, and writes to Duration are ignored.
    ''' </summary>
    Private Class MediaFrame
        Inherits VCFrame

        Private m_Frame As vMixCodecLibrary.FFFrame
        Private m_Info As VCVideoInfo
        Private m_Buffers() As MediaBuffer

        Public Sub New(f As vMixCodecLibrary.FFFrame, interval As Integer)
            m_Frame = f
            ' Describes the whole picture as a rectangle at the origin, using the frame's own
            ' stride and the interval supplied by the caller.
            m_Info = New VCVideoInfo(f.StreamIndex, GetVCVideoFormat(f.Format), New VCSize(f.Width, f.Height), interval, f.Stride, New VCRectangle(0, 0, New VCSize(f.Width, f.Height)))

            If (f.Data IsNot Nothing) Then
                ReDim m_Buffers(f.Data.Length - 1)

                For i = 0 To f.Data.Length - 1
                    m_Buffers(i) = New MediaBuffer(f, i)
                Next
            End If
        End Sub

        Public Overrides Function GetBuffer(index As Integer) As VCBuffer
            Return m_Buffers(index)
        End Function

        Friend ReadOnly Property Reference As vMixCodecLibrary.FFFrame
            Get
                Return m_Frame
            End Get
        End Property

        Public Overrides Property Timestamp As Long
            Get
                Return m_Frame.PTS
            End Get
            Set
                m_Frame.PTS = Value
            End Set
        End Property

        Public Overrides Property Duration As Long
            Get
                Return 0
            End Get
            Set
            End Set
        End Property

        Public Overrides ReadOnly Property Info As VCInfo
            Get
                Return m_Info
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Steps run in order: create the instance, attach the device, open the file, build the
    ''' streams, then start the thread. Each failure destroys the instance and zeroes the handle
    ''' before throwing.
    ''' </summary>
    Public Sub New(dev As VCDevice, filename As String)
        m_Instance = FF_CreateInstance()

        If (m_Instance = IntPtr.Zero) Then
            Throw New VCException("Could not create FF Instance.")
        End If

        If (dev IsNot Nothing) Then
            ' A Nothing device opens without hardware, but any non-null device other than
            ' VCD3D9Device is rejected.
            If (TypeOf dev Is VCD3D9Device) Then
                Dim d = CType(dev, VCD3D9Device)

                Dim res = FF_SetDevice(m_Instance, 0, d.DeviceManager)

                If (res < 0) Then
                    FF_DestroyInstance(m_Instance)
                    m_Instance = IntPtr.Zero
                    Throw New VCException("Could not set hardware device: " & res)
                End If
            Else
                FF_DestroyInstance(m_Instance)
                m_Instance = IntPtr.Zero
                Throw New VCException("Device type not supported.")
            End If
        End If

        Dim result = FF_OpenInput(m_Instance, filename, m_Info)

        If (result < 0) Then
            FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            Throw New VCException("Could not open media file: " & result)
        End If

        ' A negative index marks an absent stream, which stays Nothing; all later code checks for
        ' that.
        If (m_Info.AudioStream.Index >= 0) Then
            m_AudioStream = New VCMediaStream(m_Instance, FFStreamType.Audio, m_Info.AudioStream)
        End If

        If (m_Info.VideoStream.Index >= 0) Then
            m_VideoStream = New VCMediaStream(m_Instance, FFStreamType.Video, m_Info.VideoStream)
        End If

        m_Messages = New Queue(Of VCMediaMessage)()

        ' The thread starts last, so DemuxProc finds the streams and the message queue already
        ' built.
        m_Demux = New VCThread()
        m_Demux.StartThread(AddressOf DemuxProc, Nothing)
    End Sub

    Public ReadOnly Property State As VCMediaState
        Get
            Return m_State
        End Get
    End Property


    ''' <summary>
    ''' Only stores the state; no event is raised.
    ''' </summary>
    Protected Sub OnStateChange(newState As VCMediaState)
        If (Me.m_State <> newState) Then
            Me.m_State = newState
        End If
    End Sub

    Private Sub SendMessage(v As VCMediaMessage)
        SyncLock m_Messages
            m_Messages.Enqueue(v)
        End SyncLock
        ' Wakes the demux thread at once. Seek uses QueueMessage instead, so its message is picked
        ' up on the thread's next pass.
        m_Demux.SetDataReady()
    End Sub

    Public Sub ChangeStreamState(newState As VCMediaState)
        If (m_VideoStream IsNot Nothing) Then
            m_VideoStream.ChangeState(newState)
        End If

        If (m_AudioStream IsNot Nothing) Then
            m_AudioStream.ChangeState(newState)
        End If

    End Sub

    ''' <summary>
    ''' Each pass checks for exit, handles at most one message, reads packets until the buffers are
    ''' full or reading fails, then sleeps 5 ms.
    ''' </summary>
    Private Sub DemuxProc()
        Dim result As Integer = 0

        While True

            If (m_Demux.IsThreadExited()) Then
                'QUIT
                Exit Sub
            End If

            Dim msg As VCMediaMessage = Nothing

            SyncLock m_Messages
                If (m_Messages.Count > 0) Then
                    msg = m_Messages.Dequeue()
                End If
            End SyncLock

            If (msg IsNot Nothing) Then
                Select Case msg.MessageType
                    Case VCMediaMessageType.Seek
                        ' A stream index of -1 and flags of 0 are passed. On success the state
                        ' returns to Running, so reading resumes even after end of file. A
                        ' non-zero result drops the message and leaves the state unchanged.
                        result = FF_SeekInput(m_Instance, -1, msg.Value, 0)

                        If (result = 0) Then
                            OnStateChange(VCMediaState.Running)

                            SendFlush(msg.Value)

                            If (m_VideoStream IsNot Nothing) Then
                                m_VideoStream.SendPreRoll()
                            End If


                        End If
                End Select
            End If

            If (m_State <> VCMediaState.Completed) Then

                Do
                    If (m_Demux.IsThreadExited()) Then
                        Exit Sub
                    End If

                    ' Example: with video at 30 and audio at 12, audio is below 50, so a packet is
                    ' read even if it belongs to video.
                    If (((Not (m_VideoStream Is Nothing) AndAlso m_VideoStream.Count < VIDEO_COUNT) Or (Not (m_AudioStream Is Nothing) AndAlso m_AudioStream.Count < AUDIO_COUNT))) Then
                        Dim ffp As New FFPacket()

                        result = FF_ReadFormatPacket(m_Instance, ffp)
                        ' Result -300 means end of file. Any other non-zero result just ends this
                        ' pass, and reading is retried after the sleep.
                        If (result = -300) Then
                            OnStateChange(VCMediaState.Completed)
                            'EOF
                            SendEOF()
                            Exit Do
                        ElseIf (result <> 0) Then
                            Exit Do
                        Else
                            ' Packets whose index matches neither stream are dropped.
                            If (m_Info.VideoStream.Index = ffp.StreamIndex) Then
                                If (m_VideoStream IsNot Nothing) Then
                                    m_VideoStream.SendPacket(ffp)
                                End If
                            ElseIf (m_Info.AudioStream.Index = ffp.StreamIndex) Then
                                If (m_AudioStream IsNot Nothing) Then
                                    m_AudioStream.SendPacket(ffp)
                                End If
                            End If
                        End If
                    Else
                        Exit Do
                    End If

                Loop

            End If

            Thread.Sleep(5)

        End While

    End Sub

    Private Sub SendEOF()
        If (Not (m_AudioStream Is Nothing)) Then
            m_AudioStream.SendEOF()
        End If

        If (Not (m_VideoStream Is Nothing)) Then
            m_VideoStream.SendEOF()
        End If
    End Sub

    Private Sub SendFlush(newStartTime As Long)
        If (Not (m_AudioStream Is Nothing)) Then
            m_AudioStream.SendFlush(newStartTime)
        End If

        If (Not (m_VideoStream Is Nothing)) Then
            m_VideoStream.SendFlush(newStartTime)
        End If
    End Sub

    ''' <summary>
    ''' Converted from the file's FF units.
    ''' </summary>
    Public ReadOnly Property Duration As Long
        Get
            Return (ConvertFromFFTimestamp(m_Info.Duration))
        End Get
    End Property

    Public Sub Seek(timestamp As Long)
        ' Converts the position to FF units and offsets it by the file's start time; the seek
        ' itself happens later on the demux thread.
        Dim nts As Long = ConvertToFFTimestamp(timestamp)
        nts += m_Info.StartTime
        QueueMessage(VCMediaMessageType.Seek, nts)
    End Sub

    Private Sub QueueMessage(v As VCMediaMessageType, value As Long)
        SyncLock m_Messages
            Dim msg As New VCMediaMessage()
            msg.MessageType = v
            msg.Value = value
            m_Messages.Enqueue(msg)

        End SyncLock

    End Sub

    ''' <summary>
    ''' The demux thread is disposed before the streams and the native instance it uses.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()

        If (m_Demux IsNot Nothing) Then
            m_Demux.Dispose()
            m_Demux = Nothing
        End If

        If (m_VideoStream IsNot Nothing) Then
            m_VideoStream.Dispose()
            m_VideoStream = Nothing
        End If

        If (m_AudioStream IsNot Nothing) Then
            m_AudioStream.Dispose()
            m_AudioStream = Nothing
        End If

        If (m_Instance <> IntPtr.Zero) Then
            FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If

        MyBase.DisposeInternal()
    End Sub

    Private Sub m_AudioStream_SamplesArrived(sender As Object, e As SamplesArrivedEventArgs) Handles m_AudioStream.SamplesArrived
        RaiseEvent SamplesArrived(Me, e)
    End Sub

    Private Sub m_VideoStream_FrameArrived(sender As Object, e As FrameArrivedEventArgs) Handles m_VideoStream.FrameArrived
        RaiseEvent FrameArrived(Me, e)
    End Sub

    Private Sub m_Demux_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_Demux.ThreadException
    End Sub

    ''' <summary>
    ''' Handles both streams' Completed events. For example, when video finishes first nothing is
    ''' raised, and Completed fires once audio also reports Completed.
    ''' </summary>
    Private Sub m_VideoStream_Completed(sender As Object, e As EventArgs) Handles m_VideoStream.Completed, m_AudioStream.Completed
        If (m_VideoStream Is Nothing OrElse m_VideoStream.State = VCMediaState.Completed) Then
            If (m_AudioStream Is Nothing OrElse m_AudioStream.State = VCMediaState.Completed) Then
                OnCompleted()
            End If
        End If
    End Sub

    Protected Sub OnCompleted()
        RaiseEvent Completed(Me, EventArgs.Empty)
    End Sub
End Class
