Imports System.Runtime.InteropServices
Imports zaldeTix.vMixCodecLibrary

''' <summary>
''' Receives MPEG-TS on one connected SRT socket and demuxes it. The first H.264, HEVC or AV1
''' stream is decoded with the VC decoders and the AAC streams with SRTAudioStream; frames and
''' samples are raised DecodeDelay (100-ns units) after their timestamps fall due on a clock that
''' starts with the first of them. Packets of any other stream are raised at once as data while
''' DataEnabled is set.
''' </summary>
Public Class SRTDecoder
    Inherits SRTBase

    Public Event FrameArrived(sender As Object, e As FrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As SamplesArrivedEventArgs)
    Public Event DataArrived(sender As Object, e As DataArrivedEventArgs)

    Private Const AVERROR_EOF As Integer = -541478725
    ''' <summary>
    ''' A timestamp further than this (1 s) from the clock, beyond the delay, restarts the clock.
    ''' </summary>
    Private Const MAX_DRIFT As Long = 10000000

    Private m_Device As VCDevice
    Private m_DecodeDelay As Long
    Private m_AudioTrack As Integer
    Private m_DataEnabled As Boolean
    Private m_CurrentVideoCodec As TSCodec = TSCodec.None

    Private m_Instance As IntPtr
    ''' <summary>
    ''' Kept in a field so the delegate behind the native function pointer is not collected.
    ''' </summary>
    Private m_ReadFunc As read_packet
    Private WithEvents m_ReceiveThread As VCThread
    Private WithEvents m_OutputThread As VCThread

    Private m_VideoIndex As Integer = -1
    Private m_VideoTimeBase As VCRational
    Private m_VideoDecoder As VCVideoDecoderBase
    Private m_AudioStreams As New List(Of SRTAudioStream)
    Private m_SelectedAudio As New List(Of SRTAudioStream)

    Private m_Clock As New VCClock
    Private m_Frames As New VCBufferQueue(Of VCFrame)(Stopwatch.StartNew)
    Private m_Samples As New VCBufferQueue(Of VCSample)(Stopwatch.StartNew)
    Private m_NextFrame As VCFrame
    Private m_NextSample As VCSample

    ''' <summary>
    ''' Takes ownership of the socket. An audioTrack below 0 interleaves all AAC streams, in stream
    ''' order, into one sample; otherwise only the stream at that position is decoded.
    ''' </summary>
    Public Sub New(sck As Integer, dev As VCDevice, decodeDelay As Long, audioTrack As Integer)
        MyBase.New(sck)
        m_Device = dev
        m_DecodeDelay = decodeDelay
        m_AudioTrack = audioTrack

        m_OutputThread = New VCThread
        m_OutputThread.StartThread(AddressOf OutputProc, Nothing)
        m_ReceiveThread = New VCThread
        m_ReceiveThread.StartThread(AddressOf ReceiveProc, AddressOf ReceiveInit)
    End Sub

    Public Property DataEnabled As Boolean
        Get
            Return m_DataEnabled
        End Get
        Set(value As Boolean)
            m_DataEnabled = value
        End Set
    End Property

    Public ReadOnly Property CurrentVideoCodec As TSCodec
        Get
            Return m_CurrentVideoCodec
        End Get
    End Property

    Public Overrides Function IsConnected() As Boolean
        Return SRTSend.IsSocketConnected(m_Socket)
    End Function

    ''' <summary>
    ''' Closes the socket, which ends the receive thread; the object stays until disposed.
    ''' </summary>
    Public Sub Close()
        CloseSocket()
    End Sub

    ''' <summary>
    ''' Native callback for the demuxer's input. A failed receive reports the end of the stream.
    ''' </summary>
    Private Function ReadPacket(opaque As IntPtr, buf As IntPtr, bufSize As Integer) As Integer
        Dim n = Receive(buf, bufSize)
        If n <= 0 Then
            Return AVERROR_EOF
        End If
        Return n
    End Function

    ''' <summary>
    ''' Opens the demuxer, which reads the start of the stream to find its streams.
    ''' </summary>
    Private Sub ReceiveInit()
        m_Instance = FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Could not create FF instance.")
        End If
        m_ReadFunc = New read_packet(AddressOf ReadPacket)
        Dim hr = FF_SetInputFormat(m_Instance, MUX_TS, IntPtr.Zero, SRT.PACKET_SIZE, Marshal.GetFunctionPointerForDelegate(m_ReadFunc), IntPtr.Zero)
        If hr <> 0 Then
            Throw New VCException("Could not open SRT input: " & hr)
        End If

        For i As Integer = 0 To FF_GetStreamCount(m_Instance) - 1
            Dim name As IntPtr
            Dim si As New FFStreamInfo
            If FF_GetStreamInfo(m_Instance, i, name, si) <> 0 Then Continue For
            Dim codec = Marshal.PtrToStringAnsi(name)
            If codec = CODEC_AAC Then
                m_AudioStreams.Add(New SRTAudioStream(si.Index))
            ElseIf m_VideoDecoder Is Nothing AndAlso (codec = CODEC_H264 OrElse codec = CODEC_HEVC OrElse codec = CODEC_AV1) Then
                Dim interval As Integer = 0
                If si.FrameRate.num > 0 Then
                    interval = si.FrameRate.ToInterval
                End If
                If codec = CODEC_H264 Then
                    m_VideoDecoder = New VC264Decoder(m_Device, interval)
                    m_CurrentVideoCodec = TSCodec.H264
                ElseIf codec = CODEC_HEVC Then
                    m_VideoDecoder = New VCHEVCDecoder(m_Device, interval)
                    m_CurrentVideoCodec = TSCodec.HEVC
                Else
                    m_VideoDecoder = New VCAV1Decoder(m_Device, interval)
                    m_CurrentVideoCodec = TSCodec.AV1
                End If
                m_VideoIndex = si.Index
                m_VideoTimeBase = si.TimeBase
            End If
            VCLogging.WriteInfo("SRT.Decoder.Stream: " & si.Index & "," & codec)
        Next

        m_AudioStreams.Sort(New SRTAudioStreamSorter)
        If m_AudioTrack < 0 Then
            m_SelectedAudio.AddRange(m_AudioStreams)
        ElseIf m_AudioTrack < m_AudioStreams.Count Then
            m_SelectedAudio.Add(m_AudioStreams(m_AudioTrack))
        End If
    End Sub

    Private Sub ReceiveProc()
        Dim pkt As New FFPacket
        Dim hr = FF_ReadFormatPacket(m_Instance, pkt)
        If hr <> 0 Then
            Throw New VCException("SRT input ended: " & hr)
        End If
        Try
            Dim audio = m_AudioStreams.Find(Function(a) a.Index = pkt.StreamIndex)
            If pkt.StreamIndex = m_VideoIndex Then
                DecodeVideo(pkt)
            ElseIf audio IsNot Nothing Then
                If m_SelectedAudio.Contains(audio) Then
                    audio.Write(pkt)
                    QueueSamples()
                End If
            ElseIf m_DataEnabled Then
                Dim d As New VCData(pkt.Length)
                Marshal.Copy(pkt.Buffer, d.Data, 0, pkt.Length)
                d.Timestamp = pkt.PTS
                RaiseEvent DataArrived(Me, New DataArrivedEventArgs(d))
            End If
        Finally
            FF_ReturnPacket(m_Instance, pkt)
        End Try
    End Sub

    ''' <summary>
    ''' A frame the decoder does not take at once goes in again after its output is read.
    ''' </summary>
    Private Sub DecodeVideo(pkt As FFPacket)
        Dim f = m_VideoDecoder.CreateFrame(pkt.Length)
        Try
            Dim tmp(pkt.Length - 1) As Byte
            Marshal.Copy(pkt.Buffer, tmp, 0, pkt.Length)
            Dim b = f.GetBuffer(0)
            Marshal.Copy(tmp, 0, b.LockBuffer, pkt.Length)
            b.UnlockBuffer()
            b.SetCurrentLength(pkt.Length)
            f.Timestamp = ConvertTimestamp(pkt.PTS, m_VideoTimeBase)

            If Not m_VideoDecoder.WriteFrame(f) Then
                ReadFrames()
                m_VideoDecoder.WriteFrame(f)
            End If
        Finally
            f.Release()
        End Try
        ReadFrames()
    End Sub

    Private Sub ReadFrames()
        Dim o As VCFrame = Nothing
        Do While m_VideoDecoder.ReadFrame(o)
            m_Frames.Enqueue(o)
            o = Nothing
        Loop
    End Sub

    ''' <summary>
    ''' A sample goes out once every selected stream has one; several streams are interleaved
    ''' side by side, in stream order.
    ''' </summary>
    Private Sub QueueSamples()
        For Each a In m_SelectedAudio
            If a.BufferCount = 0 Then Return
        Next
        If m_SelectedAudio.Count = 1 Then
            m_Samples.Enqueue(m_SelectedAudio(0).GetSample)
            Return
        End If
        Dim first = m_SelectedAudio(0).PeekSample
        Dim ch = m_SelectedAudio.Sum(Function(a) a.Channels)
        Dim s As New VCSample(first.SamplesPerChannel, first.SampleRate, ch, first.Timestamp)
        Dim idx As Integer = 0
        For Each a In m_SelectedAudio
            a.CopyNextSample(first.SamplesPerChannel, s.Samples, idx, ch)
            idx += a.Channels
        Next
        m_Samples.Enqueue(s)
    End Sub

    Private Sub OutputProc()
        If m_NextFrame Is Nothing Then m_NextFrame = m_Frames.Dequeue
        If m_NextSample Is Nothing Then m_NextSample = m_Samples.Dequeue

        Dim sent As Boolean = False
        If m_NextFrame IsNot Nothing AndAlso IsDue(m_NextFrame.Timestamp) Then
            Dim f = m_NextFrame
            m_NextFrame = Nothing
            RaiseEvent FrameArrived(Me, New FrameArrivedEventArgs(f))
            sent = True
        End If
        ' Sample timestamps count samples at the stream's header rate.
        If m_NextSample IsNot Nothing AndAlso IsDue(m_NextSample.Timestamp * 10000000L \ m_SelectedAudio(0).SampleRate) Then
            Dim s = m_NextSample
            m_NextSample = Nothing
            RaiseEvent SamplesArrived(Me, New SamplesArrivedEventArgs(s))
            sent = True
        End If
        If Not sent Then
            Threading.Thread.Sleep(1)
        End If
    End Sub

    Private Function IsDue(ts As Long) As Boolean
        If Not m_Clock.Running OrElse Math.Abs(ts - m_Clock.GetTime) > m_DecodeDelay + MAX_DRIFT Then
            m_Clock.Start(ts - m_DecodeDelay)
        End If
        Return m_Clock.GetTime >= ts
    End Function

    Private Sub m_Thread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_ReceiveThread.ThreadException, m_OutputThread.ThreadException
        OnThreadException(e.Exception, "SRTDecoder.Thread")
    End Sub

    ''' <summary>
    ''' The socket is closed first, so a receive blocked in the demuxer returns and its thread
    ''' can stop.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        CloseSocket()
        If m_ReceiveThread IsNot Nothing Then
            m_ReceiveThread.Dispose()
            m_ReceiveThread = Nothing
        End If
        If m_OutputThread IsNot Nothing Then
            m_OutputThread.Dispose()
            m_OutputThread = Nothing
        End If
        If m_Instance <> IntPtr.Zero Then
            FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        Dim f = m_Frames.Dequeue
        Do While f IsNot Nothing
            f.Release()
            f = m_Frames.Dequeue
        Loop
        If m_NextFrame IsNot Nothing Then
            m_NextFrame.Release()
            m_NextFrame = Nothing
        End If
        If m_VideoDecoder IsNot Nothing Then
            m_VideoDecoder.Dispose()
            m_VideoDecoder = Nothing
        End If
        For Each a In m_AudioStreams
            a.Dispose()
        Next
        m_AudioStreams.Clear()
        MyBase.DisposeInternal()
    End Sub
End Class
