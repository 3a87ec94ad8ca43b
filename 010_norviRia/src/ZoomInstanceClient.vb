''' <summary>
''' Runs one meeting session in a separate hidden child process and talks to it through a ZoomNode
''' pipe server. The constructor creates the pipe first, kills any running process with the same
''' executable name, and then starts the child with the pipe name among its command-line arguments.
''' Commands go out as ZoomNodeMessage values, and every message coming back is routed by
''' m_Server_MessageReceived to a base-class On* handler. Media frames move through four
''' SharedMemoryPool instances, and the child announces each pool over the pipe. Outgoing frames are
''' copied into a free buffer and sent by index, and incoming frames are read by index and unlocked
''' after the handler runs.
''' </summary>
Public Class ZoomInstanceClient
    Inherits ZoomInstanceBase

    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to MessageReceived and Ended. DisposeInternal
    ''' sets this field to Nothing, and every sender checks it, so calls made after disposal are
    ''' silently dropped.
    ''' </summary>
    Private WithEvents m_Server As ZoomNode

    Private m_Process As Process
    ''' <summary>
    ''' The Read pools carry frames from this side to the child and are filled by SendVideo and
    ''' SendAudio. Each stays Nothing until the child's matching SharedMemory...Created message
    ''' arrives.
    ''' </summary>
    Private m_ReadVideoMemory As SharedMemoryPool
    Private m_ReadAudioMemory As SharedMemoryPool
    ''' <summary>
    ''' The Write pools carry frames from the child to this side and are read when VideoReceived or
    ''' AudioReceived messages arrive.
    ''' </summary>
    Private m_WriteVideoMemory As SharedMemoryPool
    Private m_WriteAudioMemory As SharedMemoryPool
    Private m_MeetingID As ULong


    ''' <summary>
    ''' Matches on the executable's file name without extension, so "C:\bin\node.exe" kills every
    ''' process named "node". Any exception, such as access denied on one process, ends the loop and
    ''' is only logged, so the processes after it are left running.
    ''' </summary>
    Private Sub CheckExistingProcesses(nodePath As String)

        Try
            For Each ps In Process.GetProcessesByName(System.IO.Path.GetFileNameWithoutExtension(nodePath))
                NodeLogging.WriteInfo("ClosingExistingProcess: " & ps.Id)
                ps.Kill()
            Next
        Catch ex As Exception
            NodeLogging.WriteError(ex, "ProcessCheck")
        End Try
    End Sub

    ''' <summary>
    ''' Quotes a value using the Windows argument rules. A backslash stays literal unless it comes
    ''' before a quote. A run of backslashes before a quote is doubled plus one, which also escapes
    ''' the quote. Trailing backslashes are doubled so they don't escape the closing quote. For
    ''' example, a\"b becomes "a\\\"b", c:\dir\ becomes "c:\dir\\", and Nothing becomes "" so the
    ''' argument still takes its place.
    ''' </summary>
    Private Shared Function QuoteArgument(value As String) As String
        Dim sb As New System.Text.StringBuilder("""")
        If value IsNot Nothing Then
            ' Counts backslashes that have been seen but not yet written. How many to write
            ' depends on the character that follows them.
            Dim backslashes As Integer = 0
            For Each ch As Char In value
                If ch = "\"c Then
                    backslashes += 1
                    Continue For
                End If
                If ch = """"c Then
                    sb.Append("\"c, backslashes * 2 + 1)
                Else
                    sb.Append("\"c, backslashes)
                End If
                sb.Append(ch)
                backslashes = 0
            Next
            sb.Append("\"c, backslashes * 2)
        End If
        sb.Append(""""c)
        Return sb.ToString()
    End Function


    ''' <summary>
    ''' The order matters: m_Server must exist before the arguments are built, because its PipeName
    ''' goes on the command line. Stray processes are killed before the new one starts.
    ''' </summary>
    Public Sub New(nodePath As String, meetingNumber As ULong, meetingPassword As String, displayName As String, jwt As String, zak As String, join As Boolean, ui As Boolean, streaming As Boolean, sdkPath As String)
        m_MeetingID = meetingNumber
        m_Server = New ZoomNode
        CheckExistingProcesses(nodePath)

        Dim Path = nodePath
        ' The arguments are positional: the meeting number goes unquoted, the booleans as True or
        ' False, and the strings quoted by QuoteArgument.
        Dim Arguments = meetingNumber & " " & QuoteArgument(meetingPassword) & " " & QuoteArgument(displayName) & " " & QuoteArgument(jwt) & " " & QuoteArgument(zak) & " " & join.ToString & " " & ui.ToString & " " & streaming.ToString & " " & QuoteArgument(m_Server.PipeName) & " " & QuoteArgument(sdkPath)


        Dim ps As New ProcessStartInfo
        ps.FileName = Path
        ps.Arguments = Arguments
        ' Combined with Hidden, this starts the child through the shell without a visible window.
        ps.UseShellExecute = True
        ps.WindowStyle = ProcessWindowStyle.Hidden
        m_Process = Process.Start(ps)
    End Sub

    Public ReadOnly Property MeetingID As ULong
        Get
            Return m_MeetingID
        End Get
    End Property

    ''' <summary>
    ''' The request goes to the child first, and only then is the subscription recorded in the base
    ''' class. Nothing happens at all once the instance is disposed.
    ''' </summary>
    Public Overrides Sub SubscribeVideo(uId As UInteger, resolution As ZoomResolution, typ As ZoomDataType)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SubscribeUser, uId, CInt(resolution), CInt(typ)))
            MyBase.SubscribeVideo(uId, resolution, typ)
        End If
    End Sub
    Public Overrides Sub UnsubscribeVideo(uID As UInteger, typ As ZoomDataType)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.UnsubscribeUser, uID, CInt(typ), 0))
            MyBase.UnsubscribeVideo(uID, typ)
        End If

    End Sub


    ''' <summary>
    ''' A frame is sent only while in a meeting, recording, with the video source started and the
    ''' read pool announced. Otherwise, or when GetFreeBuffer returns Nothing because every buffer
    ''' is busy, the frame is dropped without error.
    ''' </summary>
    Public Overrides Sub SendVideo(p As IntPtr, len As Integer, width As Integer, height As Integer, fmt As ZoomFrameDataFormat)
        If InMeeting And IsRecording And m_VideoStarted AndAlso m_ReadVideoMemory IsNot Nothing AndAlso m_Server IsNot Nothing Then
            Dim mem = m_ReadVideoMemory.GetFreeBuffer()
            If mem IsNot Nothing Then

                Kernel32.CopyMemory(mem.Data, p, CUInt(len))
                mem.DataLength = len
                ' Only the buffer index, dimensions and format go over the pipe; the child reads
                ' the pixel bytes from shared memory.
                m_Server.SendMessage(New ZoomNodeMessage(mem.Index, width, height, CInt(fmt)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Follows the same gating and drop rules as SendVideo, but depends on the audio source state
    ''' and the audio read pool.
    ''' </summary>
    Public Overrides Sub SendAudio(p As IntPtr, len As Integer, sampleRate As Integer, channels As Integer)

        If InMeeting And IsRecording And m_AudioStarted AndAlso m_ReadAudioMemory IsNot Nothing AndAlso m_Server IsNot Nothing Then
            Dim mem = m_ReadAudioMemory.GetFreeBuffer()
            If mem IsNot Nothing Then
                Kernel32.CopyMemory(mem.Data, p, CUInt(len))
                mem.DataLength = len
                m_Server.SendMessage(New ZoomNodeMessage(mem.Index, sampleRate, channels))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs on whatever thread ZoomNode raises MessageReceived on. Message types not listed here
    ''' are ignored.
    ''' </summary>
    Private Sub m_Server_MessageReceived(sender As Object, e As ZoomNodeMessageEventArgs) Handles m_Server.MessageReceived
        Dim msg = e.Message
        Select Case msg.Type

            ' Each announcement replaces the pool. msg.Message, Param1 and Param2 are passed to
            ' SharedMemoryPool exactly as received.
            Case ZoomNodeMessageType.SharedMemoryReadVideoCreated
                m_ReadVideoMemory = New SharedMemoryPool(msg.Message, msg.Param1, msg.Param2)
            Case ZoomNodeMessageType.SharedMemoryReadAudioCreated
                m_ReadAudioMemory = New SharedMemoryPool(msg.Message, msg.Param1, msg.Param2)
            Case ZoomNodeMessageType.SharedMemoryWriteVideoCreated
                m_WriteVideoMemory = New SharedMemoryPool(msg.Message, msg.Param1, msg.Param2)
            Case ZoomNodeMessageType.SharedMemoryWriteAudioCreated
                m_WriteAudioMemory = New SharedMemoryPool(msg.Message, msg.Param1, msg.Param2)
            Case ZoomNodeMessageType.UserJoin
                OnUserJoined(msg.UserId, msg.Extra2, msg.Message, msg.Extra)
            Case ZoomNodeMessageType.UserLeave
                OnUserLeft(msg.UserId)
            Case ZoomNodeMessageType.MeetingStarted
                OnMeetingStarted()
            Case ZoomNodeMessageType.MeetingFailed
                OnMeetingFailed(msg.Param1)
            Case ZoomNodeMessageType.VideoReceived
                ' Frames that arrive before the write pool is announced, or whose index Param1
                ' finds no buffer, are dropped.
                If m_WriteVideoMemory IsNot Nothing Then
                    Dim mem = m_WriteVideoMemory.GetBufferByIndex(msg.Param1)
                    If mem IsNot Nothing Then
                        Try
                            ' The event args point at mem.Data, and the buffer is unlocked as soon
                            ' as the handler returns. Subscribers should copy the data during the
                            ' call rather than keep the pointer.
                            OnVideoReceived(New ZoomVideoEventArgs(msg.UserId, mem.Data, mem.DataLength, CType(msg.Param2, ZoomDataType), msg.Param3, msg.Param4, msg.Param5))
                        Finally
                            ' The unlock is in Finally so a handler that throws still releases the
                            ' buffer to the child.
                            mem.Unlock()
                        End Try
                    End If
                End If
            Case ZoomNodeMessageType.AudioReceived
                If m_WriteAudioMemory IsNot Nothing Then
                    ' Uses the same index lookup and unlock-after-handler pattern as video, with
                    ' Param2 and Param3 passed as the audio parameters.
                    Dim mem = m_WriteAudioMemory.GetBufferByIndex(msg.Param1)
                    If mem IsNot Nothing Then
                        Try
                            OnAudioReceived(New ZoomAudioEventArgs(msg.UserId, mem.Data, mem.DataLength, msg.Param2, msg.Param3))
                        Finally
                            mem.Unlock()
                        End Try
                    End If
                End If
            Case ZoomNodeMessageType.ChatReceived
                OnChatReceived(msg.UserId, msg.Message)
            Case ZoomNodeMessageType.MeetingEnded
                OnMeetingEnded()
            Case ZoomNodeMessageType.RecordingStarted
                OnRecordingStarted()
            Case ZoomNodeMessageType.RecordingStopped
                OnRecordingStopped()
            Case ZoomNodeMessageType.MeetingInfo
                OnMeetingInfo(msg.Message, msg.Extra)
            Case ZoomNodeMessageType.RecordingRejected
                OnRecordingRejected()
            Case ZoomNodeMessageType.SelfUser
                OnSelfUser(msg.UserId)
            Case ZoomNodeMessageType.VideoSourceInitialized
                OnVideoSourceInitialized(CUInt(msg.Param1), CUInt(msg.Param2))
            Case ZoomNodeMessageType.VideoSourceStarted
                OnVideoSourceStarted()
            Case ZoomNodeMessageType.VideoSourceStopped
                OnVideoSourceStopped()
            Case ZoomNodeMessageType.AudioSourceStarted
                OnAudioSourceStarted()
            Case ZoomNodeMessageType.AudioSourceStopped
                OnAudioSourceStopped()
            Case ZoomNodeMessageType.NoticeReceived
                OnNoticeReceived(CType(msg.Param1, ZoomNoticeType), msg.Message)
            Case ZoomNodeMessageType.UserRaiseHand
                OnUserRaiseHand(msg.UserId)
            Case ZoomNodeMessageType.Exception
                OnException(New ZoomException(msg.Message, msg.Extra, CType(msg.Param1, ZoomExceptionSource)))
            Case ZoomNodeMessageType.RecordingReady
                OnRecordingReady()
            Case ZoomNodeMessageType.MeetingPasswordIncorrect
                OnMeetingPasswordIncorrect()
            Case ZoomNodeMessageType.GenericEventReceived
                OnGenericEventReceived(msg.Message, msg.UserId, msg.Param1)
            Case ZoomNodeMessageType.ParticipantsReset
                OnParticipantsReset()
            Case ZoomNodeMessageType.QuestionReceived
                OnQuestionReceived(msg.Extra, msg.Message)
            Case ZoomNodeMessageType.AnswerReceived
                OnAnswerReceived(msg.Extra, msg.Extra2, msg.Message)
            Case ZoomNodeMessageType.TestResult
                OnTestResult(msg.Param1)
            Case ZoomNodeMessageType.GetStatusResult
                OnGetStatusResult(CType(msg.Param1, ZoomStatusType), msg.Param2)
            Case ZoomNodeMessageType.UserLowerHand
                OnUserLowerHand(msg.UserId)
            Case ZoomNodeMessageType.WindowCreated
                OnWindowCreated(msg.Param9)
            Case ZoomNodeMessageType.WindowDestroyed
                OnWindowDestroyed(msg.Param9)
            Case ZoomNodeMessageType.SharingStarted
                OnSharingStarted(msg.UserId)
            Case ZoomNodeMessageType.SharingStopped
                OnSharingStopped(msg.UserId)
            Case ZoomNodeMessageType.LanguageAvailable
                OnLanguageAvailable(msg.Param1, msg.Message)
        End Select
    End Sub

    Public Overrides Sub StartRecording()
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.StartRecording))
        End If
    End Sub
    Public Overrides Sub StopRecording()
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.StopRecording))
        End If
    End Sub
    Public Overrides Sub StopMeeting()
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.StopMeeting))
        End If
    End Sub

    ''' <summary>
    ''' The pipe is disposed before the base cleanup runs, and the field is cleared so later calls
    ''' become no-ops.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Server IsNot Nothing Then
            m_Server.Dispose()
            m_Server = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Raised when the pipe ends. The base flags are cleared directly, which makes SendVideo and
    ''' SendAudio stop sending at once, and the failure is reported as a pipe-sourced ZoomException.
    ''' </summary>
    Private Sub m_Server_Ended(sender As Object, e As EventArgs) Handles m_Server.Ended
        m_InMeeting = False
        m_Recording = False
        OnException(New ZoomException("Zoom has ended unexpectedly", ZoomExceptionSource.Pipe))
    End Sub

    Public Overrides Sub SendChat(recipient As UInteger, message As String, typ As ZoomChatMessageType)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SendChat, recipient, message, typ))
        End If
    End Sub

    Public Overrides Sub GetNotice(typ As ZoomNoticeType)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.GetNotice, CInt(typ), 0, 0))
        End If
    End Sub
    Public Overrides Sub ShowInterface(typ As ZoomInterfaceType, x As Integer, y As Integer)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.ShowInterface, CInt(typ), x, y))
        End If
    End Sub

    Public Overrides Sub Test(param As Integer)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.Test, param))
        End If
    End Sub

    ''' <summary>
    ''' Raises the base join event locally without involving the child. The id is used both as the
    ''' second argument and inside the name, so 5 gives "5" and "User5".
    ''' </summary>
    Public Sub AddDummyUser(id As UInteger)
        OnUserJoined(id, id.ToString, "User" & id, Nothing)
    End Sub

    Public Overrides Sub GetStatus(typ As ZoomStatusType)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.GetStatus, CInt(typ)))
        End If
    End Sub

    ''' <summary>
    ''' Both the integer and the string value are sent regardless of which one the setting uses.
    ''' </summary>
    Public Overrides Sub ConfigureSetting(typ As ZoomSettingType, iValue As Integer, szValue As String)
        If m_Server IsNot Nothing Then
            m_Server.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.ConfigureSetting, CInt(typ), iValue, szValue))
        End If
    End Sub
End Class
