' Runs one capture or playback stream on a device channel through the native auto-circulate calls,
' and keeps a shared registry of live streams so that new streams can check which channels and
' formats a device already uses. The constructor claims and routes the channel group and
' initialises circulation, StartStream and StopStream switch it and the interrupt subscription on
' and off, and DisposeInternal undoes both and unregisters the stream. Capture calls Receive once
' per frame. Playback calls SendBegin to get the buffers, fills them, then calls SendEnd to queue
' them. Both paths lazily create 4096-byte-aligned buffers that are reused for every frame, and
' both wait on device interrupts until the driver has data or room.
Imports System.Runtime.InteropServices

Public Class AJAStream
    Inherits AVSDK.AVStream

    Private m_Device As AJADevice
    ''' <summary>
    ''' Native channel specifier derived from the index and direction, passed to every
    ''' auto-circulate and interrupt call.
    ''' </summary>
    Private m_Crosspoint As Integer
    Private m_StartFrame As Integer
    Private m_EndFrame As Integer
    Private m_Index As Integer
    Private m_VideoBuffer As AVSDK.AVBuffer
    Private m_AudioBuffer As AVSDK.AVBuffer
    Private m_BlockAlign As Integer
    ''' <summary>
    ''' True between StartStream and StopStream, which tells DisposeInternal whether the interrupt
    ''' is still subscribed.
    ''' </summary>
    Private m_Running As Boolean
    ''' <summary>
    ''' Set once by StartStream and never cleared, so DisposeInternal releases hardware only for
    ''' streams that were started.
    ''' </summary>
    Private m_Started As Boolean
    ''' <summary>
    ''' Count of frames actually sent by SendEnd; it drives the five-frame audio cadence in
    ''' SendBegin.
    ''' </summary>
    Private m_Frames As Integer = 0
    ''' <summary>
    ''' Every channel index the stream's format occupies, each of which is claimed against other
    ''' streams and routed.
    ''' </summary>
    Private m_Indexes As Integer()
    Private m_Output As Boolean = False
    Private Const BUFFER_ALIGNMENT As Integer = 4096
    Private m_AlignedVideo As AlignedMemory
    Private m_AlignedAudio As AlignedMemory

    ''' <summary>
    ''' Registry of constructed, undisposed streams across all devices, locked on itself by every
    ''' reader and writer.
    ''' </summary>
    Private Shared m_Streams As New List(Of AJAStream)

    ''' <summary>
    ''' True if any registered stream on the device has the channel as its primary index or among
    ''' its occupied indexes.
    ''' </summary>
    Friend Shared Function ChannelInUse(ByVal deviceIndex As Integer, ByVal channel As Integer) As Boolean
        SyncLock (m_Streams)
            For Each stream As AJAStream In m_Streams
                If (stream.m_Device.Index = deviceIndex) Then
                    If (stream.m_Index = channel) Then Return True
                    If Not stream.m_Indexes Is Nothing Then
                        For Each idx As Integer In stream.m_Indexes
                            If idx = channel Then Return True
                        Next
                    End If
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' True if the device has any registered stream at all.
    ''' </summary>
    Friend Shared Function StreamInUse(ByVal deviceIndex As Integer) As Boolean

        SyncLock (m_Streams)
            For Each stream In m_Streams
                If (stream.m_Device.Index = deviceIndex) Then
                    Return True
                End If
            Next
        End SyncLock

        Return False
    End Function

    ''' <summary>
    ''' Formats 2160 lines tall or more count as extended, so 3840x2160 returns True and 1920x1080
    ''' returns False.
    ''' </summary>
    Friend Shared Function FormatIsExtended(ByVal fmt As AVSDK.AVVideoFormat) As Boolean

        If (fmt.Dimensions.Height >= 2160) Then
            Return True
        End If
        Return False

    End Function

    ''' <summary>
    ''' True if any stream on the device currently reports an extended format from its channel.
    ''' </summary>
    Friend Shared Function ExtendedInUse(ByVal deviceIndex As Integer) As Boolean
        SyncLock (m_Streams)

            For Each stream In m_Streams
                If (stream.m_Device.Index = deviceIndex) Then
                    Dim fmt As AVSDK.AVVideoFormat = stream.m_Channel.GetVideoFormat
                    If (FormatIsExtended(fmt)) Then
                        Return True
                    End If
                End If
            Next

        End SyncLock
        Return False
    End Function

    ''' <summary>
    ''' True if any stream on the device differs in frame rate, dimensions or field format. A device
    ''' with no streams gives False.
    ''' </summary>
    Friend Shared Function DifferentFormatInUse(ByVal deviceIndex As Integer, ByVal fmt As AVSDK.AVVideoFormat) As Boolean
        SyncLock (m_Streams)

            For Each stream In m_Streams
                If (stream.m_Device.Index = deviceIndex) Then
                    Dim channelFmt As AVSDK.AVVideoFormat = stream.m_Channel.GetVideoFormat
                    Dim isDiff As Boolean = (channelFmt.FrameRate <> fmt.FrameRate) Or (channelFmt.Dimensions <> fmt.Dimensions) Or (channelFmt.FieldFormat <> fmt.FieldFormat)
                    If (isDiff) Then Return True
                End If
            Next

        End SyncLock
        Return False
    End Function

    Public Sub New(ByVal channel As AJAChannel, ByVal index As Integer, ByVal typ As AVSDK.AVChannelType, ByVal startFrameNumber As Integer, ByVal endFrameNumber As Integer)
        MyBase.New(channel)

        m_Device = channel.Device
        m_Output = False
        If (typ = AVSDK.AVChannelType.kAVChannelTypeOutput) Then
            m_Output = True
        End If
        ' The crosspoint depends on direction as well as index, so input and output on the same
        ' index get different specifiers.
        m_Crosspoint = AJANative.AJAGetCrossPoint(index, m_Output)

        m_StartFrame = startFrameNumber
        m_EndFrame = endFrameNumber

        m_Index = index
        ' The occupied index set comes from the format the device reports for this index, not from
        ' the channel object.
        Dim fmt As AJANative.NTV2VideoFormat = AJANative.AJAGetVideoFormat(CType(m_Device, AJADevice).m_Device, index)
        Dim fmt2 As AVSDK.AVVideoFormat = AJAChannel.ConvertVideoFormat(fmt)
        m_Indexes = AJAChannel.GetIndexes(index, fmt2)

        ' All indexes are checked before anything is changed on the device, so a clash throws
        ' without side effects.
        For Each idx As Integer In m_Indexes
            If ChannelInUse(m_Device.Index, idx) Then
                Throw New AJAException("Device channel is already in use")

            End If
        Next

        ' Circulation is stopped first so that routing and initialisation start from a halted
        ' crosspoint.
        AJANative.AJAStopAutoCirculate(m_Device.m_Device, m_Crosspoint)

        Dim vc As AVSDK.AVVideoConnector = m_Channel.GetVideoConnector

        Dim p As Integer = 0

        ' The connector type becomes the routing code: SDI 1, composite 2, DVI 3, HDMI 4, and any
        ' other connector leaves 0.
        Select Case vc
            Case AVSDK.AVVideoConnector.kAVVideoConnectorCOMP
                p = 2
            Case AVSDK.AVVideoConnector.kAVVideoConnectorDVI
                p = 3
            Case AVSDK.AVVideoConnector.kAVVideoConnectorHDMI
                p = 4
            Case AVSDK.AVVideoConnector.kAVVideoConnectorSDI
                p = 1
        End Select

        For Each idx As Integer In m_Indexes
            If Not AJANative.AJAConfigureBasicRouting(CType(m_Device, AJADevice).m_Device, idx, m_Output, p) Then
                Throw New AJAException("Unable to configure routing: " & m_Channel.ToString)
            End If
        Next

        If Not AJANative.AJAInitAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint, startFrameNumber, endFrameNumber) Then
            Throw New AJAException("Initialisation of Stream Failed: " & m_Channel.ToString & "," & startFrameNumber & "," & endFrameNumber)
        End If

        ' The stream is registered only after every step has succeeded, so a constructor that
        ' throws leaves no registry entry.
        SyncLock m_Streams
            m_Streams.Add(Me)
        End SyncLock
    End Sub

    Public Overrides Sub StartStream()
        If Not AJANative.AJAStartAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint) Then
            Throw New AJAException("Could not start Stream")

        End If

        ' The interrupt is subscribed after circulation starts, and _WaitForBuffer relies on it to
        ' block.
        AJANative.AJASubscribeInterrupt(m_Device.m_Device, m_Crosspoint, m_Output)

        m_Running = True
        m_Started = True
    End Sub

    Public Overrides Sub StopStream()
        If Not AJANative.AJAStopAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint) Then
            Throw New AJAException("Could not stop Stream")
        End If

        AJANative.AJAUnsubscribeInterrupt(m_Device.m_Device, m_Crosspoint, m_Output)

        m_Running = False
    End Sub

    ''' <summary>
    ''' Runs on every Receive and SendBegin but allocates only the first time, so buffers and
    ''' pointers stay fixed for the stream's life and each call returns the same objects.
    ''' </summary>
    Private Sub _CreateBuffers()
        ' create buffers
        If m_VideoBuffer Is Nothing Then
            m_VideoBuffer = New AVSDK.AVBuffer
            Dim fmt As AVSDK.AVVideoFormat = m_Channel.GetVideoFormat
            With m_VideoBuffer
                .VideoFormat = m_Channel.GetVideoFormat
                ' The frame size is stride times height, for example a 3840-byte stride at 1080
                ' lines gives 4147200 bytes, and the whole frame counts as valid.
                .MemorySize = .VideoFormat.Stride * .VideoFormat.Dimensions.Height
                m_AlignedVideo = New AlignedMemory(.MemorySize, BUFFER_ALIGNMENT)
                .MemoryPtr = m_AlignedVideo.Pointer
                .ValidMemorySize = .MemorySize
            End With
        End If
        If m_AudioBuffer Is Nothing Then
            m_AudioBuffer = New AVSDK.AVBuffer
            With m_AudioBuffer
                .AudioFormat = m_Channel.GetAudioFormat
                ' 4096 * 1024 is 4194304 bytes. ValidMemorySize is left unset here and is filled
                ' per frame by Receive or by the caller before SendEnd.
                .MemorySize = 4096 * 1024 ' 4MB audio buffer size
                m_AlignedAudio = New AlignedMemory(.MemorySize, BUFFER_ALIGNMENT)
                .MemoryPtr = m_AlignedAudio.Pointer
                .Samples = 0
                ' Bytes per sample frame assume four bytes per channel, so two channels give 8.
                m_BlockAlign = .AudioFormat.Channels * 4
            End With
        End If
    End Sub

    ''' <summary>
    ''' If no frame becomes ready, video and audio are left as the caller passed them. Callers must
    ''' check for that, and they must copy the data before the next call overwrites the shared
    ''' buffers.
    ''' </summary>
    Public Overrides Sub Receive(ByRef video As AVSDK.AVBuffer, ByRef audio As AVSDK.AVBuffer)

        _CreateBuffers()

        If _WaitForBuffer(False) Then

            Dim xferInfo As New AJANative.AUTOCIRCULATE_TRANSFER_STRUCT
            Dim outputTransferStatus As New AJANative.AUTOCIRCULATE_TRANSFER_STATUS_STRUCT

            xferInfo.channelSpec = m_Crosspoint
            xferInfo.videoBufferSize = m_VideoBuffer.MemorySize
            xferInfo.videoDmaOffset = 0
            xferInfo.audioBufferSize = m_AudioBuffer.MemorySize
            xferInfo.frameRepeatCount = 1
            ' The same desiredFrame and format settings are used in SendEnd, so both directions
            ' move 8-bit YCbCr frames.
            xferInfo.desiredFrame = &HFFFFFFFF
            xferInfo.frameBufferFormat = AJANative.NTV2FrameBufferFormat.NTV2_FBF_8BIT_YCBCR
            xferInfo.bDisableExtraAudioInfo = True
            xferInfo.videoBuffer = m_VideoBuffer.MemoryPtr
            xferInfo.audioBuffer = m_AudioBuffer.MemoryPtr

            If Not AJANative.AJATransferWithAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint, xferInfo, outputTransferStatus) Then
                Throw New Exception("Unable to receive buffer from device")

            End If

            m_VideoBuffer.Timestamp = outputTransferStatus.frameStamp.frameTime
            m_AudioBuffer.Timestamp = outputTransferStatus.frameStamp.frameTime

            ' A reported size larger than the buffer is ignored, which leaves the previous frame's
            ' valid size and sample count in place.
            If (outputTransferStatus.audioBufferSize <= m_AudioBuffer.MemorySize) Then
                m_AudioBuffer.ValidMemorySize = outputTransferStatus.audioBufferSize
                ' The sample count is bytes over block size, for example 6400 bytes of 2-channel
                ' audio at 8 bytes per frame gives 800.
                m_AudioBuffer.Samples = m_AudioBuffer.ValidMemorySize / m_BlockAlign
            End If

            video = m_VideoBuffer
            audio = m_AudioBuffer

        End If
    End Sub

    ''' <summary>
    ''' Reverses the byte order of each 4-byte word in the valid region, so bytes 01 02 03 04 become
    ''' 04 03 02 01, and it works through a managed copy.
    ''' </summary>
    Private Sub _ConvertAudio(ByVal b As AVSDK.AVBuffer)
        Dim byteBuffer(b.ValidMemorySize - 1) As Byte
        Marshal.Copy(b.MemoryPtr, byteBuffer, 0, byteBuffer.Length)
        For i As Integer = 0 To byteBuffer.Length - 1 Step 4
            Array.Reverse(byteBuffer, i, 4)
        Next
        Marshal.Copy(byteBuffer, 0, b.MemoryPtr, byteBuffer.Length)
    End Sub

    ''' <summary>
    ''' Must precede SendEnd, since it creates the buffers that SendEnd reads. It sets only the
    ''' audio sample count, and the caller fills the data and the audio ValidMemorySize.
    ''' </summary>
    Public Overrides Sub SendBegin(ByRef video As AVSDK.AVBuffer, ByRef audio As AVSDK.AVBuffer)

        _CreateBuffers()

        ' Non-integer rates spread their samples over a five-frame cycle. At 59.94 that is
        ' 800+801*4 = 4004, and at 29.97 it is 1602*3+1601*2 = 8008, so the average per frame
        ' stays constant.
        Dim m As Integer = m_Frames Mod 5
        Dim samples As Integer = 0
        Select Case m_VideoBuffer.VideoFormat.FrameRate
            ' Whole rates give 48000 samples per second, for example 60*800, 50*960, 30*1600,
            ' 25*1920 and 24*2000.
            Case 60.0F
                samples = 800
            Case 59.94F
                Select Case m
                    Case 0
                        samples = 800
                    Case 1, 2, 3, 4
                        samples = 801
                End Select
            Case 50.0F
                samples = 960
            Case 30.0F
                samples = 1600
            Case 29.97F
                Select Case m
                    Case 0, 2, 4
                        samples = 1602
                    Case 1, 3
                        samples = 1601
                End Select
            Case 25.0F
                samples = 1920
            Case 24.0F
                samples = 2000
            Case 23.98F
                samples = 2002
            ' Unlisted rates send no audio samples.
            Case Else
                samples = 0
        End Select
        m_AudioBuffer.Samples = samples

        video = m_VideoBuffer
        audio = m_AudioBuffer
    End Sub

    Public Overrides Sub SendEnd()

        ' If the driver has no room after waiting, the frame is dropped silently and m_Frames does
        ' not advance, which keeps the cadence aligned with frames actually sent.
        If _WaitForBuffer(True) Then

            Dim xferInfo As New AJANative.AUTOCIRCULATE_TRANSFER_STRUCT
            Dim outputTransferStatus As New AJANative.AUTOCIRCULATE_TRANSFER_STATUS_STRUCT

            xferInfo.channelSpec = m_Crosspoint
            ' Video always sends the full frame, because _CreateBuffers sets its valid size to the
            ' whole buffer.
            xferInfo.videoBufferSize = m_VideoBuffer.ValidMemorySize 'this amount to be transferred
            xferInfo.audioBufferSize = m_AudioBuffer.ValidMemorySize

            xferInfo.videoDmaOffset = 0
            xferInfo.frameRepeatCount = 1
            xferInfo.desiredFrame = &HFFFFFFFF
            xferInfo.frameBufferFormat = AJANative.NTV2FrameBufferFormat.NTV2_FBF_8BIT_YCBCR
            xferInfo.bDisableExtraAudioInfo = True
            xferInfo.videoBuffer = m_VideoBuffer.MemoryPtr
            xferInfo.audioBuffer = m_AudioBuffer.MemoryPtr

            If Not AJANative.AJATransferWithAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint, xferInfo, outputTransferStatus) Then
                Throw New Exception("Unable to send buffer to device")

            End If

            m_Frames = m_Frames + 1
        End If
    End Sub

    ''' <summary>
    ''' Checks the driver first and waits for an interrupt only if needed. Sending allows a second
    ''' wait and check, while receiving gives up after one. False means the caller should skip this
    ''' frame.
    ''' </summary>
    Private Function _WaitForBuffer(ByVal send As Boolean) As Boolean

        If _BufferReady(send) Then Return True

        Dim br As Boolean = AJANative.AJAWaitForInterrupt(CType(m_Device, AJADevice).m_Device, m_Crosspoint, send)

        If br Then
            If _BufferReady(send) Then Return True
            If send Then
                br = AJANative.AJAWaitForInterrupt(CType(m_Device, AJADevice).m_Device, m_Crosspoint, send)
                If br Then
                    If _BufferReady(send) Then Return True
                End If
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Any state other than starting, running, timed start or init throws, so a stopped or faulted
    ''' driver surfaces as an exception rather than as an endless wait.
    ''' </summary>
    Private Function _BufferReady(ByVal send As Boolean) As Boolean

        Dim outputStatus As New AJANative.AUTOCIRCULATE_STATUS_STRUCT
        If Not AJANative.AJAGetAutoCirculate(CType(m_Device, AJADevice).m_Device, m_Crosspoint, outputStatus) Then
            Throw New AJAException("Could not get driver state")

        End If

        Select Case outputStatus.state
            Case AJANative.NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_STARTING, _
                 AJANative.NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_RUNNING, _
                 AJANative.NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_STARTING_AT_TIME, _
                 AJANative.NTV2AutoCirculateState.NTV2_AUTOCIRCULATE_INIT
                If send Then
                    ' Sending needs free slots in the frame range. With start 0 and end 7, it is
                    ' ready while fewer than 7 frames are queued.
                    If outputStatus.bufferLevel < (outputStatus.endFrame - outputStatus.startFrame) Then Return True
                Else

                    ' Receiving needs at least one captured frame waiting.
                    If outputStatus.bufferLevel > 0 Then
                        Return True
                    End If
                End If
            Case Else
                Throw New AJAException("Driver could not be started: " & outputStatus.state.ToString)
        End Select

        Return False

    End Function

    ''' <summary>
    ''' Hardware is released only if the stream was started, and then the interrupt is unsubscribed
    ''' only while it is still running. Buffers are freed and the registry entry is removed in every
    ''' case.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Started Then
            If Not m_Device Is Nothing Then
                AJANative.AJAStopAutoCirculate(m_Device.m_Device, m_Crosspoint)
                If m_Running Then AJANative.AJAUnsubscribeInterrupt(m_Device.m_Device, m_Crosspoint, m_Output)
                If Not m_Indexes Is Nothing Then
                    For Each idx As Integer In m_Indexes
                        ' Each occupied index is deconfigured, which frees the whole channel group
                        ' that the constructor routed.
                        AJANative.AJAConfigureChannel(m_Device.m_Device, idx, False)
                    Next
                End If
                m_Running = False
            End If
        End If

        If Not m_VideoBuffer Is Nothing Then
            If Not m_AlignedVideo Is Nothing Then m_AlignedVideo.Dispose()
            m_AlignedVideo = Nothing
            m_VideoBuffer = Nothing
        End If

        If Not m_AudioBuffer Is Nothing Then
            If Not m_AlignedAudio Is Nothing Then m_AlignedAudio.Dispose()
            m_AlignedAudio = Nothing
            m_AudioBuffer = Nothing
        End If

        SyncLock m_Streams
            If m_Streams.Contains(Me) Then
                m_Streams.Remove(Me)
            End If
        End SyncLock

    End Sub
End Class
