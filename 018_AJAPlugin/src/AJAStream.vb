' Drives one capture or playback stream on a device channel through the native auto-circulate
' calls. The constructor routes and initialises the channel set. StartStream and StopStream run
' it, and Receive, or SendBegin followed by SendEnd, moves one frame of video and audio per call.
' A shared list of live streams lets the shared checks refuse a channel, a device or a frame-rate
' family that another stream already holds. Each stream lazily owns one aligned video buffer and
' one aligned audio buffer, reused for every frame and freed in DisposeInternal. Before each
' transfer the stream polls the driver's buffer level and waits on the interrupt subscribed in
' StartStream.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports AVSDK

Public Class AJAStream
    Inherits AVStream

    Private m_Device As AJADevice
    ''' <summary>
    ''' Kept as passed to the constructor, which hands the same range to AJAInitAutoCirculate.
    ''' </summary>
    Private m_StartFrame, m_EndFrame As Integer
    Private m_Index As Integer
    Private m_VideoBuffer As AVBuffer
    Private m_AudioBuffer As AVBuffer
    ''' <summary>
    ''' Bytes per audio sample frame, set in _CreateBuffers as channels times 4; Receive divides
    ''' byte counts by it.
    ''' </summary>
    Private m_BlockAlign As Integer
    ''' <summary>
    ''' Set by StartStream and cleared by StopStream; DisposeInternal unsubscribes the interrupt
    ''' only while it is True.
    ''' </summary>
    Private m_Running As Boolean
    ''' <summary>
    ''' Count of frames sent successfully; SendEnd increments it and SendBegin takes it modulo 5 for
    ''' the audio cadence.
    ''' </summary>
    Private m_Frames As Integer = 0
    ''' <summary>
    ''' Every device channel index this stream occupies; the first one is the channel used for each
    ''' auto-circulate call.
    ''' </summary>
    Private m_Indexes() As Integer
    Private m_Output As Boolean = False
    ''' <summary>
    ''' Least buffer level a capture waits for before reading; the constructor raises it to 2 when a
    ''' marker file exists.
    ''' </summary>
    Private m_MinBuffers As Integer = 1

    Private Const BUFFER_ALIGNMENT As Integer = 4096
    Private Const AUDIO_BUFFER_SIZE As Integer = 4 * 1024 * 1024

    ''' <summary>
    ''' Every stream that finished construction, guarded by SyncLock on the list itself; the shared
    ''' checks scan it and DisposeInternal removes the entry.
    ''' </summary>
    Private Shared m_Streams As New List(Of AJAStream)
    ''' <summary>
    ''' True when a registered stream on the same device has this channel as its primary index or
    ''' among its other indexes.
    ''' </summary>
    Friend Shared Function ChannelInUse(ByVal deviceIndex As Integer, ByVal channel As Integer) As Boolean
        SyncLock m_Streams
            For Each str As AJAStream In m_Streams
                If str.m_Device.Index = deviceIndex Then
                    If str.ChannelIndex = channel Then
                        Return True
                    ElseIf str.m_Indexes IsNot Nothing Then
                        For Each n As Integer In str.m_Indexes
                            If n = channel Then
                                Return True
                            End If
                        Next
                    End If
                End If
            Next
        End SyncLock
        Return False
    End Function
    Public ReadOnly Property Output As Boolean
        Get
            Return Me.m_Output
        End Get
    End Property

    ''' <summary>
    ''' True when any registered stream uses the device at all, whatever its channel.
    ''' </summary>
    Friend Shared Function StreamInUse(ByVal deviceIndex As Integer) As Boolean
        SyncLock m_Streams
            For Each str As AJAStream In m_Streams
                If str.m_Device.Index = deviceIndex Then Return True
            Next
        End SyncLock
        Return False
    End Function
    ''' <summary>
    ''' Formats 2160 lines tall or more count as extended, so 3840x2160 is extended and 1920x1080 is
    ''' not.
    ''' </summary>
    Friend Shared Function FormatIsExtended(ByVal fmt As AVVideoFormat) As Boolean
        Return (fmt.Dimensions.Height >= 2160)
    End Function
    ''' <summary>
    ''' Reads each stream's current format from its channel, so the answer follows the format in use
    ''' now rather than at construction.
    ''' </summary>
    Friend Shared Function ExtendedInUse(ByVal deviceIndex As Integer) As Boolean
        SyncLock m_Streams
            For Each str As AJAStream In m_Streams
                If str.m_Device.Index = deviceIndex Then
                    Dim fmt As AVVideoFormat = str.m_Channel.GetVideoFormat
                    If FormatIsExtended(fmt) Then
                        Return True
                    End If
                End If
            Next
        End SyncLock
        Return False
    End Function
    ''' <summary>
    ''' Compares only frame rate, dimensions and field format; a stream on the device differing in
    ''' any of these makes the result True.
    ''' </summary>
    Friend Shared Function DifferentFormatInUse(ByVal deviceIndex As Integer, ByVal fmt As AVVideoFormat) As Boolean
        SyncLock m_Streams
            For Each str As AJAStream In m_Streams
                If str.m_Device.Index = deviceIndex Then
                    Dim existingFmt As AVVideoFormat = str.m_Channel.GetVideoFormat()
                    If (existingFmt.FrameRate <> fmt.FrameRate) Or existingFmt.Dimensions <> fmt.Dimensions Or existingFmt.FieldFormat <> fmt.FieldFormat Then
                        Return True
                    End If
                End If
            Next
        End SyncLock
        Return False
    End Function
    ''' <summary>
    ''' Throws when the new rate and an existing rate differ in being whole or fractional: 29.97
    ''' truncates to 29 and so is fractional, while 30 is not, so that pair is refused. With
    ''' channel1Only set, only streams on channel index 0 are checked, in either direction;
    ''' otherwise only streams with the same Output value are checked.
    ''' </summary>
    Friend Shared Sub CheckDifferentClockFamilyInUse(ByVal deviceIndex As Integer, ByVal fmt As AVVideoFormat, ByVal output As Boolean, ByVal channel1Only As Boolean)
        Dim newRate As Single = CSng(Math.Truncate(fmt.FrameRate))
        Dim newFractional As Boolean = False
        If newRate <> fmt.FrameRate Then newFractional = True
        SyncLock m_Streams
            For Each str As AJAStream In m_Streams
                If str.m_Device.Index = deviceIndex AndAlso (str.ChannelIndex = 0 Or Not channel1Only) AndAlso (str.Output = output Or channel1Only) Then
                    Dim existingFmt As AVVideoFormat = str.m_Channel.GetVideoFormat()
                    Dim existingRate As Single = CSng(Math.Truncate(existingFmt.FrameRate))
                    Dim existingFractional As Boolean = False
                    If existingRate <> existingFmt.FrameRate Then existingFractional = True
                    'Both are fractional or both are or not
                    If newFractional <> existingFractional Then
                        Throw New AJAException("The selected Frame Rate " & fmt.FrameRate & " is not compatible with an existing Frame Rate currently in use of " & existingFmt.FrameRate & "." & vbCrLf & "Fractional frame rates cannot be mixed with other frame rates on this device.")
                    End If
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Requires m_Indexes to hold at least one entry.
    ''' </summary>
    Private ReadOnly Property ChannelIndex As Integer
        Get
            Return Me.m_Indexes(0)
        End Get
    End Property


    ''' <summary>
    ''' Steps run in a fixed order: read the hardware format, work out the channel set, refuse
    ''' channels already held, check the clock family, stop any running circulation, route every
    ''' channel and initialise circulation. The stream joins m_Streams only after all of them
    ''' succeed, so a stream that threw here never counts as holding its channels and
    ''' DisposeInternal skips releasing routing for it.
    ''' </summary>
    Public Sub New(ByVal channel As AJAChannel, ByVal index As Integer, ByVal typ As AVChannelType, ByVal startFrameNumber As Integer, ByVal endFrameNumber As Integer)
        MyBase.New(channel)

        ' A marker file in the common application data folder makes captures wait for two queued
        ' frames instead of one.
        Dim path As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\calneRel\ajabufferfix.txt"
        If IO.File.Exists(path) Then
            m_MinBuffers = 2
        End If

        m_Device = CType(channel.Device, AJADevice)

        m_Output = False
        If typ = AVChannelType.Output Then
            m_Output = True
        End If

        Me.m_StartFrame = startFrameNumber
        Me.m_EndFrame = endFrameNumber
        Me.m_Index = index
        Dim videoInput As AVVideoConnector = m_Channel.GetVideoConnector()
        ' The format comes from what the hardware reports on this index, not from the channel
        ' settings.
        Dim ajaFmt As AJANative.NTV2VideoFormat = AJANative.AJAGetVideoFormat(Me.m_Device.m_Device, index)
        Dim fmt As AVVideoFormat = AJAChannel.ConvertVideoFormat(ajaFmt)
        m_Indexes = AJAChannel.GetIndexes(m_Device, index, fmt, videoInput)
        For Each i As Integer In m_Indexes
            If ChannelInUse(Me.m_Device.Index, i) Then
                Throw New AJAException("Device channel is already in use")
            End If
        Next
        'Check that we are not using a different frame rate family on the same card
        If m_Output AndAlso ChannelIndex <> 0 Then 'Only the first channel is required
            ' Output streams off the first channel are checked only against a stream on channel
            ' index 0, whatever its direction.
            CheckDifferentClockFamilyInUse(m_Device.Index, fmt, False, True)
        End If

        ' Stops any circulation left running on the primary channel before it is routed and
        ' initialised again.
        Call AJANative.AJAStopAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex)


        ' Connectors not listed leave the value 0, which is passed to routing unchanged.
        Dim frameStores As Integer = 0
        Select Case videoInput
            Case AVVideoConnector.RGB
                frameStores = 2
            Case AVVideoConnector.YPrPb
                frameStores = 3
            Case AVVideoConnector.YPrPb_SD
                frameStores = 4
            Case AVVideoConnector.HDMI
                frameStores = 1
        End Select
        Dim audioInput As AVAudioConnector = m_Channel.GetAudioConnector()
        Dim audioChannels As Integer = 0
        Select Case audioInput
            Case AVAudioConnector.Analog
                audioChannels = 2
            Case AVAudioConnector.AES
                audioChannels = 1
        End Select

        Dim channel2 As AJAChannel = CType(m_Channel, AJAChannel)

        ' Every channel in the set is routed with the same direction, frame-store and audio
        ' settings, not just the primary one.
        For Each i As Integer In m_Indexes
            If (Not AJANative.AJAConfigureBasicRouting(Me.m_Device.m_Device, i, m_Output, frameStores, audioChannels)) Then
                Throw New AJAException("Unable to configure routing: " + m_Channel.ToString)
            End If
        Next


        If (Not AJANative.AJAInitAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex, startFrameNumber, endFrameNumber, m_Output)) Then
            Throw New AJAException("Initialisation of Stream Failed: " & ChannelIndex & "," & startFrameNumber & "," & endFrameNumber)
        End If

        SyncLock m_Streams
            m_Streams.Add(Me)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Starts circulation, then subscribes to the channel interrupt that _WaitForBuffer blocks on.
    ''' </summary>
    Public Overrides Sub StartStream()
        If (Not AJANative.AJAStartAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex)) Then
            Throw New AJAException("Could not start Stream")
        End If
        AJANative.AJASubscribeInterrupt(Me.m_Device.m_Device, Me.ChannelIndex, Me.m_Output)
        Me.m_Running = True
    End Sub
    ''' <summary>
    ''' A failed stop throws before the interrupt is released, leaving m_Running True.
    ''' </summary>
    Public Overrides Sub StopStream()
        If (Not AJANative.AJAStopAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex)) Then
            Throw New AJAException("Could not stop Stream")
        End If
        AJANative.AJAUnsubscribeInterrupt(Me.m_Device.m_Device, Me.ChannelIndex, Me.m_Output)
        Me.m_Running = False
    End Sub
    ''' <summary>
    ''' Own the native memory behind the two buffers and must live as long as the buffers' MemoryPtr
    ''' values are in use.
    ''' </summary>
    Dim m_AlignedVideo As AlignedMemory
    Dim m_AlignedAudio As AlignedMemory
    ''' <summary>
    ''' Creates each buffer once and keeps it, so every later frame reuses the same memory and the
    ''' same AVBuffer objects. The video size is stride times height from the channel format at
    ''' first call, so a later format change is not picked up.
    ''' </summary>
    Private Sub _CreateBuffers()
        If (Me.m_VideoBuffer Is Nothing) Then
            Me.m_VideoBuffer = New AVBuffer
            Dim fmt As AVVideoFormat = m_Channel.GetVideoFormat

            With Me.m_VideoBuffer
                .VideoFormat = m_Channel.GetVideoFormat
                ' A stride of 3840 bytes and a height of 1080 give 4,147,200 bytes.
                .MemorySize = .VideoFormat.Stride * .VideoFormat.Dimensions.Height

                m_AlignedVideo = New AlignedMemory(.MemorySize, BUFFER_ALIGNMENT)
                .MemoryPtr = m_AlignedVideo.Pointer
                .ValidMemorySize = .MemorySize
            End With

        End If
        If (Me.m_AudioBuffer Is Nothing) Then
            Me.m_AudioBuffer = New AVBuffer
            With Me.m_AudioBuffer
                .AudioFormat = m_Channel.GetAudioFormat
                ' Audio gets a fixed 4 MiB whatever the format, and Receive hands this to the
                ' driver as the space available.
                .MemorySize = AUDIO_BUFFER_SIZE

                m_AlignedAudio = New AlignedMemory(.MemorySize, BUFFER_ALIGNMENT)
                .MemoryPtr = m_AlignedAudio.Pointer
                .Samples = 0
                ' Each sample takes 4 bytes per channel, so two channels give 8 bytes.
                Me.m_BlockAlign = .AudioFormat.Channels * 4
            End With
        End If
    End Sub


    ''' <summary>
    ''' Returns without touching video or audio when no frame is ready, so the caller keeps its
    ''' previous references. Otherwise both are set to this stream's shared buffers, which the next
    ''' Receive overwrites.
    ''' </summary>
    Public Overrides Sub Receive(ByRef video As AVBuffer, ByRef audio As AVBuffer)
        _CreateBuffers()
        If (Not _WaitForBuffer(False)) Then Return

        Dim cir As New AJANative.CIRCULATE_IO
        With cir

            .AudioBuffer = m_AudioBuffer.MemoryPtr
            .AudioBufferLength = m_AudioBuffer.MemorySize
            .VideoBuffer = m_VideoBuffer.MemoryPtr
            .VideoBufferLength = m_VideoBuffer.MemorySize

            ' The driver fills both buffers and writes the timestamp and the audio byte count back
            ' into cir.
            If (Not AJANative.AJATransferWithAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex, cir, False)) Then
                Throw New Exception("Unable to receive buffer from device")
            End If

            Me.m_VideoBuffer.Timestamp = .Timestamp
            Me.m_AudioBuffer.Timestamp = .Timestamp

            ' An audio length beyond the buffer leaves the previous size and sample count in
            ' place. Otherwise, with two channels, 6400 bytes give 6400 / 8 = 800 samples.
            If (.AudioBufferLength <= m_AudioBuffer.MemorySize) Then
                Me.m_AudioBuffer.ValidMemorySize = .AudioBufferLength
                Me.m_AudioBuffer.Samples = CInt(Me.m_AudioBuffer.ValidMemorySize / m_BlockAlign)
            End If

            video = m_VideoBuffer
            audio = m_AudioBuffer
        End With
    End Sub








    ''' <summary>
    ''' Reverses the byte order of each 4-byte group, copying the valid bytes to a managed array and
    ''' back into the same memory.
    ''' </summary>
    Private Sub _ConvertAudio(ByVal b As AVBuffer)
        Dim data() As Byte
        ReDim data(b.ValidMemorySize - 1)
        Marshal.Copy(b.MemoryPtr, data, 0, data.Length)
        For i As Integer = 0 To data.Length - 1 Step 4
            Array.Reverse(data, i, 4)
        Next
        Marshal.Copy(data, 0, b.MemoryPtr, data.Length)
    End Sub

    ''' <summary>
    '''How the audio samples per frame fall out:
    '''60fps: 800 samples for every frame.
    '''59.94fps: 800 samples for the first frame, 801 for the next 4.
    '''50fps: 960 samples for every frame.
    '''30fps: 1600 samples for every frame.
    '''29.97fps: for frames 0, 2, 4 (the even frames), 1602 samples. For frames 1, 3 (the odd frames), 1601 samples.
    '''25fps: 1920 samples for every frame.
    '''24fps: 2000 samples for every frame
    '''23.98fps: 2002 samples for every frame.
    ''' </summary>
    Public Overrides Sub SendBegin(ByRef video As AVBuffer, ByRef audio As AVBuffer)
        _CreateBuffers()
        ' The position in a five-frame cycle comes from the count of frames already sent; with
        ' m_Frames at 7 it is 2, which at 29.97 gives 1602 samples.
        Dim frameInRaceSet As Integer = m_Frames Mod 5

        Dim validSamples As Integer = 0
        ' Rates are matched exactly as Single values; any rate not listed gives 0 samples.
        Dim rate As Single = m_VideoBuffer.VideoFormat.FrameRate
        If rate = 60 Then
            validSamples = 800
        ElseIf rate = 59.94F Then
            If frameInRaceSet = 0 Then
                validSamples = 800
            Else
                validSamples = 801
            End If
        ElseIf rate = 50 Then
            validSamples = 960
        ElseIf rate = 30 Then
            validSamples = 1600
        ElseIf rate = 29.97F Then
            If ((frameInRaceSet = 0) Or (frameInRaceSet = 2) Or (frameInRaceSet = 4)) Then
                validSamples = 1602
            Else
                validSamples = 1601
            End If
        ElseIf rate = 25 Then
            validSamples = 1920
        ElseIf rate = 24 Then
            validSamples = 2000
        ElseIf rate = 23.98F Then
            validSamples = 2002
        Else
            validSamples = 0
        End If

        ' Only the sample count is set here; the caller fills the returned buffers and SendEnd
        ' sends them.
        m_AudioBuffer.Samples = validSamples

        video = m_VideoBuffer
        audio = m_AudioBuffer
    End Sub
    Public Overrides Sub SendEnd()

        ' If no slot frees up, the frame is dropped without error and m_Frames does not advance.
        If (Not _WaitForBuffer(True)) Then Return

        Dim s As Stopwatch
        Dim cir As New AJANative.CIRCULATE_IO

        With cir
            .VideoBuffer = m_VideoBuffer.MemoryPtr
            ' Lengths come from ValidMemorySize, so what the caller sets there decides how much is
            ' sent.
            .VideoBufferLength = m_VideoBuffer.ValidMemorySize
            .AudioBuffer = m_AudioBuffer.MemoryPtr
            .AudioBufferLength = m_AudioBuffer.ValidMemorySize

            s = Stopwatch.StartNew
            If (Not AJANative.AJATransferWithAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex, cir, True)) Then
                ' On failure the driver state is read so the error carries buffer level, state,
                ' both lengths and the elapsed milliseconds of the failed call.
                Dim cs As New AJANative.CIRCULATE_STATUS
                If (Not AJANative.AJAGetAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex, cs)) Then
                    Throw New AJAException("Could not get driver state")
                Else
                    Throw New Exception("Unable to send buffer to device: " & cs.BufferLevel & "," & cs.State & "," & cir.VideoBufferLength & "," & cir.AudioBufferLength & "," & s.ElapsedMilliseconds)
                End If

            End If
            ' Counted only after a successful transfer, keeping the audio cadence in step with
            ' frames actually sent.
            Me.m_Frames += 1
        End With
    End Sub

    ''' <summary>
    ''' Checks once, then waits for one interrupt and checks again; a send gets one more interrupt
    ''' wait and check. False means the caller skips this frame.
    ''' </summary>
    Private Function _WaitForBuffer(ByVal send As Boolean) As Boolean
        If (Me._BufferReady(send)) Then Return True

        Dim result As Boolean = AJANative.AJAWaitForInterrupt(Me.m_Device.m_Device, Me.ChannelIndex, send)

        If (result) Then
            If (Me._BufferReady(send)) Then Return True
            If (send) Then
                If AJANative.AJAWaitForInterrupt(Me.m_Device.m_Device, Me.ChannelIndex, send) Then
                    If (Me._BufferReady(send)) Then Return True
                End If
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' In any running-type state, a send is ready while the queue is below the ring length, and a
    ''' receive is ready once at least m_MinBuffers frames are queued. With StartFrame 0 and
    ''' EndFrame 7, a send is ready with up to 6 queued frames. Any other state throws.
    ''' </summary>
    Private Function _BufferReady(ByVal send As Boolean) As Boolean
        Dim cs As New AJANative.CIRCULATE_STATUS

        If (Not AJANative.AJAGetAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex, cs)) Then
            Throw New AJAException("Could not get driver state")
        End If

        Select Case cs.State
            Case AJANative.AutoCirculateState.eRunning, AJANative.AutoCirculateState.eStarting, AJANative.AutoCirculateState.eDiagnostic, AJANative.AutoCirculateState.ePauseMediaClock
                If (send) Then
                    If cs.BufferLevel < (cs.EndFrame - cs.StartFrame) Then Return True
                Else
                    If (cs.BufferLevel >= m_MinBuffers) Then
                        Return True
                    End If
                End If
            Case Else
                Throw New AJAException("Driver could not be started: " & cs.State.ToString)
        End Select

        Return False
    End Function

    Protected Overrides Sub DisposeInternal()
        ' Routing is released only for a stream that was registered, but the buffers and the
        ' registry entry are freed in every case. Removing the entry makes the channels free again
        ' for ChannelInUse and StreamInUse.
        Dim registered As Boolean
        SyncLock m_Streams
            registered = m_Streams.Contains(Me)
        End SyncLock
        ' Stops circulation in every case but unsubscribes only while m_Running is set by
        ' StartStream, then releases every channel in the set.
        If (registered AndAlso Me.m_Device IsNot Nothing) Then
            AJANative.AJAStopAutoCirculate(Me.m_Device.m_Device, Me.ChannelIndex)
            If Me.m_Running Then
                AJANative.AJAUnsubscribeInterrupt(Me.m_Device.m_Device, Me.ChannelIndex, Me.m_Output)
            End If
            If m_Indexes IsNot Nothing Then
                For Each i As Integer In m_Indexes
                    AJANative.AJAConfigureChannel(m_Device.m_Device, i, False)
                Next
            End If
            Me.m_Running = False
        End If

        If (Me.m_VideoBuffer IsNot Nothing) Then
            If (m_AlignedVideo IsNot Nothing) Then
                m_AlignedVideo.Dispose()
                m_AlignedVideo = Nothing
            End If
            Me.m_VideoBuffer = Nothing
        End If


        If (Me.m_AudioBuffer IsNot Nothing) Then
            If (m_AlignedAudio IsNot Nothing) Then
                m_AlignedAudio.Dispose()
                m_AlignedAudio = Nothing
            End If
            Me.m_AudioBuffer = Nothing
        End If

        SyncLock m_Streams
            If (m_Streams.Contains(Me)) Then
                m_Streams.Remove(Me)
            End If
        End SyncLock
    End Sub

End Class
