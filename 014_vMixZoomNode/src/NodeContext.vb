' Runs one meeting session as a child process and bridges it to a parent over a named pipe.
' Startup reads ten command-line arguments and installs a shell hook. It then opens the pipe node,
' creates four shared-memory pools and announces them, and finally creates the meeting instance.
' Pipe messages from the parent become instance calls, mostly queued onto the form's UI thread
' through BeginInvoke. Instance events go the other way as pipe messages, and media travels
' through the pools with only buffer indexes sent over the pipe. Close tears down the instance,
' then the node, then exits the message loop.
Imports System.Runtime.InteropServices
Imports norviRia
Imports vMixZoomNode.WASAPI

Public Class NodeContext
    Inherits ApplicationContext

    ''' <summary>
    ''' Pipe endpoint to the parent process. Every outgoing notification goes through SendMessage
    ''' here, and its Ended event triggers shutdown.
    ''' </summary>
    Private WithEvents m_Node As ZoomNode
    ''' <summary>
    ''' Meeting instance whose events are forwarded to the parent. Close sets it to Nothing, so
    ''' every queued call re-checks it before use.
    ''' </summary>
    Private WithEvents m_Instance As ZoomInstanceServer
    ''' <summary>
    ''' Write pools carry frames out to the parent (filled in VideoReceived/AudioReceived). Read
    ''' pools carry frames in from the parent (consumed in SendVideo/SendAudio by index).
    ''' </summary>
    Private m_SharedMemoryWriteVideo As SharedMemoryPool
    Private m_SharedMemoryWriteAudio As SharedMemoryPool
    Private m_SharedMemoryReadVideo As SharedMemoryPool
    Private m_SharedMemoryReadAudio As SharedMemoryPool
    ''' <summary>
    ''' The form passed to the constructor, used only as the target for BeginInvoke so queued work
    ''' runs on its UI thread.
    ''' </summary>
    Private m_Control As Control

    ''' <summary>
    ''' Per-buffer byte lengths: 1920*1080*8 = 16,588,800 bytes per video buffer and 1024*4*16 =
    ''' 65,536 bytes per audio buffer. The parent receives the same figures in the create messages,
    ''' so both sides must agree on them.
    ''' </summary>
    Private Const DEFAULT_VIDEO_MEMORY_LENGTH = 1920 * 1080 * 8
    Private Const DEFAULT_AUDIO_MEMORY_LENGTH = 1024 * 4 * 16
    Private Const DEFAULT_VIDEO_POOL_SIZE = 24
    Private Const DEFAULT_AUDIO_POOL_SIZE = 128

    Private m_Sync As New Object

    ''' <summary>
    ''' The delegate is kept in a field so it stays reachable for as long as the native hook holds a
    ''' pointer to it. A delegate created inline in the SetWindowsHookExW call could be garbage
    ''' collected while the hook is still installed.
    ''' </summary>
    Private m_Hook As User32.HookProc = AddressOf _Hook

    ''' <summary>
    ''' Shell hook callback (WH_SHELL). Code 1 is HSHELL_WINDOWCREATED and code 2 is
    ''' HSHELL_WINDOWDESTROYED, and for both wParam is the window handle. The handle is forwarded to
    ''' the parent as a 64-bit number; all other codes are ignored.
    ''' </summary>
    Private Function _Hook(code As Integer, wParam As IntPtr, lParam As IntPtr) As Integer
        ' The hook is installed before m_Node is assigned in Startup, so callbacks arriving in
        ' that gap are dropped.
        If m_Node IsNot Nothing Then
            If code = 1 Then
                m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.WindowCreated, wParam.ToInt64))
                NodeLogging.WriteInfo("WindowCreated: " & wParam.ToInt64)
            ElseIf code = 2 Then
                m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.WindowDestroyed, wParam.ToInt64))
                NodeLogging.WriteInfo("WindowDestroyed: " & wParam.ToInt64)
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The form becomes the application context's main form, so the message loop runs until it
    ''' closes or Application.Exit is called.
    ''' </summary>
    Public Sub New(ByVal f As Form)
        MyBase.New(f)
        m_Control = f
        ' Forces the window handle to be created now; Control.BeginInvoke fails on a control that
        ' has no handle, and every queued command depends on it.
        m_Control.CreateControl()
        ' Called before any meeting instance exists, so it applies to everything created
        ' afterwards in this process.
        WASAPIHelper.SetWASAPIMuted()
    End Sub

    Public Sub Startup()
        ' Arguments are positional and exactly ten are required: meeting number, password, display
        ' name, jwt, zak, join, ui, streaming, pipe name, SDK path. ULong.Parse throws on a
        ' non-numeric meeting number. CBool throws unless the flag is a Boolean string such as
        ' "True" or a number, where "0" is False and "1" is True.
        If My.Application.CommandLineArgs.Count <> 10 Then
            Throw New ZoomException("Invalid command line", ZoomExceptionSource.NodeInit)
        End If

        Dim meetingNumber As ULong = ULong.Parse(My.Application.CommandLineArgs(0))
        Dim meetingPassword As String = My.Application.CommandLineArgs(1)
        Dim displayName As String = My.Application.CommandLineArgs(2)
        Dim jwt As String = My.Application.CommandLineArgs(3)
        Dim zak As String = My.Application.CommandLineArgs(4)
        Dim join As Boolean = CBool(My.Application.CommandLineArgs(5))
        Dim ui As Boolean = CBool(My.Application.CommandLineArgs(6))
        Dim streaming As Boolean = CBool(My.Application.CommandLineArgs(7))
        Dim pipeName As String = My.Application.CommandLineArgs(8)
        Dim sdkPath As String = My.Application.CommandLineArgs(9)

        ' Thread-local hook on the current (UI) thread; with no module handle it only sees that
        ' thread. The call's result is logged rather than checked, so a failed hook does not stop
        ' startup.
        Dim hook As IntPtr = User32.SetWindowsHookExW(User32.HookType.WH_SHELL, m_Hook, IntPtr.Zero, User32.GetCurrentThreadId)

        NodeLogging.WriteInfo("Hook: " & hook.ToInt64 & "," & Marshal.GetLastWin32Error & "," & User32.GetCurrentThreadId)

        ' Set before the instance is constructed at the end of Startup, which is the first point
        ' that needs the SDK.
        vMixZoomPluginUnmanaged.SetSDKPath(sdkPath)

        ' The node must exist before the pools, because each pool is announced through it right
        ' after creation.
        m_Node = New ZoomNode(pipeName)
        NodeLogging.WriteInfo("Node started on pipe " & pipeName & " with " & m_Node.BufferCount & " buffers")

        ' create write video memory pool
        m_SharedMemoryWriteVideo = New SharedMemoryPool(DEFAULT_VIDEO_MEMORY_LENGTH, DEFAULT_VIDEO_POOL_SIZE)
        ' Each create message carries the pool's name, buffer length and buffer count, so the
        ' parent can open the same memory by name. The four pools are announced in a fixed order,
        ' all before the instance exists, so no frame is produced before the parent knows where to
        ' find it.
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SharedMemoryVideoWriteCreate, m_SharedMemoryWriteVideo.Name, DEFAULT_VIDEO_MEMORY_LENGTH, DEFAULT_VIDEO_POOL_SIZE))
        NodeLogging.WriteInfo("Write video memory pool created")

        ' create write audio memory pool
        m_SharedMemoryWriteAudio = New SharedMemoryPool(DEFAULT_AUDIO_MEMORY_LENGTH, DEFAULT_AUDIO_POOL_SIZE)
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SharedMemoryAudioWriteCreate, m_SharedMemoryWriteAudio.Name, DEFAULT_AUDIO_MEMORY_LENGTH, DEFAULT_AUDIO_POOL_SIZE))
        NodeLogging.WriteInfo("Write audio memory pool created")

        ' create read video memory pool
        m_SharedMemoryReadVideo = New SharedMemoryPool(DEFAULT_VIDEO_MEMORY_LENGTH, DEFAULT_VIDEO_POOL_SIZE)
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SharedMemoryVideoReadCreate, m_SharedMemoryReadVideo.Name, DEFAULT_VIDEO_MEMORY_LENGTH, DEFAULT_VIDEO_POOL_SIZE))
        NodeLogging.WriteInfo("Read video memory pool created")

        ' create read audio memory pool
        m_SharedMemoryReadAudio = New SharedMemoryPool(DEFAULT_AUDIO_MEMORY_LENGTH, DEFAULT_AUDIO_POOL_SIZE)
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SharedMemoryAudioReadCreate, m_SharedMemoryReadAudio.Name, DEFAULT_AUDIO_MEMORY_LENGTH, DEFAULT_AUDIO_POOL_SIZE))
        NodeLogging.WriteInfo("Read audio memory pool created")

        ' On a ZoomException the parent is told first and the exception is then rethrown, so the
        ' caller of Startup still sees the failure. Other exception types skip the notification.
        Try
            m_Instance = New ZoomInstanceServer(meetingNumber, meetingPassword, displayName, jwt, zak, join, ui, streaming)
        Catch ex As ZoomException
            m_Node.SendMessage(New ZoomNodeMessage(ex))
            Throw ex
        End Try
        NodeLogging.WriteInfo("Zoom instance created")
    End Sub

    ''' <summary>
    ''' Queues the delegate onto the form's UI thread and returns at once. Exceptions thrown by the
    ''' queued work are logged here instead of reaching the message loop, and the caller never
    ''' learns of them.
    ''' </summary>
    Private Sub BeginInvoke(d As [Delegate])
        m_Control.BeginInvoke(
            Sub()
                Try
                    d.DynamicInvoke()
                Catch ex As Exception
                    NodeLogging.WriteError(ex, "BeginInvoke")
                End Try
            End Sub)
    End Sub

    ''' <summary>
    ''' Dispatches parent commands. Most are queued to the UI thread, and the null check inside each
    ''' lambda runs when the work executes, after Close may have cleared m_Instance. Unknown message
    ''' types are ignored, and any exception during dispatch, such as a failed cast, is logged.
    ''' </summary>
    Private Sub m_Node_MessageReceived(sender As Object, e As ZoomNodeMessageEventArgs) Handles m_Node.MessageReceived
        Try
            Dim m = e.Message
            Select Case m.Type
                Case ZoomNodeMessageType.SubscribeVideo
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.SubscribeVideo(m.UserId, CType(m.Param1, ZoomResolution), CType(m.Param2, ZoomDataType))
                            End If
                        End Sub)

                Case ZoomNodeMessageType.UnsubscribeVideo
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.UnsubscribeVideo(m.UserId, CType(m.Param1, ZoomDataType))
                            End If
                        End Sub)

                ' Runs on whichever thread raises MessageReceived, not on the UI thread. Param1 is
                ' the index of a buffer in the read video pool that the parent has filled. The
                ' Finally unlocks the buffer even if SendVideo throws, so the slot can be reused;
                ' a Nothing buffer for that index means the frame is skipped.
                Case ZoomNodeMessageType.SendVideo
                    If m_Instance IsNot Nothing Then
                        Dim smVideo = m_SharedMemoryReadVideo.GetBufferByIndex(m.Param1)
                        If smVideo IsNot Nothing Then
                            Try
                                m_Instance.SendVideo(smVideo.Data, smVideo.DataLength, m.Param2, m.Param3, CType(m.Param4, ZoomFrameDataFormat))
                            Finally
                                smVideo.Unlock()
                            End Try
                        End If
                    End If

                ' Same pattern as SendVideo but on the read audio pool. The buffer's DataLength,
                ' not its full capacity, tells SendAudio how many bytes are valid.
                Case ZoomNodeMessageType.SendAudio
                    If m_Instance IsNot Nothing Then
                        Dim smAudio = m_SharedMemoryReadAudio.GetBufferByIndex(m.Param1)
                        If smAudio IsNot Nothing Then
                            Try
                                m_Instance.SendAudio(smAudio.Data, smAudio.DataLength, m.Param2, m.Param3)
                            Finally
                                smAudio.Unlock()
                            End Try
                        End If
                    End If

                Case ZoomNodeMessageType.SendChat
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.SendChat(m.UserId, m.Message, CType(m.Param1, ZoomChatMessageType))
                            End If
                        End Sub)

                Case ZoomNodeMessageType.StartRecording
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.StartRecording()
                            End If
                        End Sub)

                Case ZoomNodeMessageType.StopRecording
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.StopRecording()
                            End If
                        End Sub)

                Case ZoomNodeMessageType.StopMeeting
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.StopMeeting()
                            End If
                        End Sub)

                Case ZoomNodeMessageType.GetNotice
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.GetNotice(CType(m.Param1, ZoomNoticeType))
                            End If
                        End Sub)

                Case ZoomNodeMessageType.ShowInterface
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.ShowInterface(CType(m.Param1, ZoomInterfaceType), m.Param2, m.Param3)
                            End If
                        End Sub)

                Case ZoomNodeMessageType.ConfigureSetting
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.ConfigureSetting(CType(m.Param1, ZoomSettingType), m.Param2, m.Message)
                            End If
                        End Sub)

                Case ZoomNodeMessageType.Test
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.Test(m.Param1)
                            End If
                        End Sub)

                Case ZoomNodeMessageType.GetStatus
                    BeginInvoke(
                        Sub()
                            If m_Instance IsNot Nothing Then
                                m_Instance.GetStatus(CType(m.Param1, ZoomStatusType))
                            End If
                        End Sub)

            End Select
        Catch ex As Exception
            NodeLogging.WriteError(ex, "MessageReceived")
        End Try
    End Sub

    ''' <summary>
    ''' The handlers from here on translate instance events into pipe messages. They run on the
    ''' thread that raises each event, and except where noted they do not catch a failing
    ''' SendMessage.
    ''' </summary>
    Private Sub m_Instance_UserJoined(sender As Object, e As ZoomUserEventArgs) Handles m_Instance.UserJoined
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.UserJoin, e.UserId, e.UniqueID, e.UserName, e.Avatar))
        NodeLogging.WriteInfo("UserJoin: " & e.UserId & "," & e.UniqueID & "," & e.UserName & "," & e.Avatar)
    End Sub

    Private Sub m_Instance_UserLeft(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.UserLeft
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.UserLeave, e.UserId))
        NodeLogging.WriteInfo("UserLeave: " & e.UserId)
    End Sub

    Private Sub m_Instance_MeetingStarted(sender As Object, e As EventArgs) Handles m_Instance.MeetingStarted
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.MeetingStarted))
        NodeLogging.WriteInfo("MeetingStarted")
    End Sub

    ''' <summary>
    ''' SendMessage is wrapped so that a broken pipe still lets the exception be logged with its
    ''' ZoomSource as the category.
    ''' </summary>
    Private Sub m_Instance_InstanceException(sender As Object, e As ZoomExceptionEventArgs) Handles m_Instance.InstanceException
        Try
            m_Node.SendMessage(New ZoomNodeMessage(e.Exception))
        Catch ex As Exception
            NodeLogging.WriteError(ex, "InstanceException")
        End Try
        NodeLogging.WriteError(e.Exception, e.Exception.ZoomSource.ToString)
    End Sub

    ''' <summary>
    ''' Copies the frame into a free write-pool buffer and sends only its index plus user id, sample
    ''' rate and channel count. If no buffer is free, the frame is dropped with no message.
    ''' DataLength is stored so the parent reads only the copied bytes.
    ''' </summary>
    Private Sub m_Instance_AudioReceived(sender As Object, e As ZoomAudioEventArgs) Handles m_Instance.AudioReceived
        Dim smAudio = m_SharedMemoryWriteAudio.GetFreeBuffer
        If smAudio IsNot Nothing Then
            Kernel32.CopyMemory(smAudio.Data, e.Data, e.DataLength)
            smAudio.DataLength = e.DataLength
            m_Node.SendMessage(New ZoomNodeMessage(smAudio.Index, e.UserId, e.SampleRate, e.Channels))
        End If
    End Sub

    ''' <summary>
    ''' Video counterpart of AudioReceived. The message carries the buffer index with user id, type,
    ''' width, height and rotation; with every buffer in use the frame is dropped.
    ''' </summary>
    Private Sub m_Instance_VideoReceived(sender As Object, e As ZoomVideoEventArgs) Handles m_Instance.VideoReceived
        Dim smVideo = m_SharedMemoryWriteVideo.GetFreeBuffer
        If smVideo IsNot Nothing Then
            Kernel32.CopyMemory(smVideo.Data, e.Data, e.DataLength)
            smVideo.DataLength = e.DataLength
            m_Node.SendMessage(New ZoomNodeMessage(smVideo.Index, e.UserId, e.Type, e.Width, e.Height, e.Rotation))
        End If
    End Sub

    Private Sub m_Instance_RecordingStarted(sender As Object, e As EventArgs) Handles m_Instance.RecordingStarted
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.RecordingStarted))
        NodeLogging.WriteInfo("RecordingStarted")
    End Sub

    Private Sub m_Instance_RecordingStopped(sender As Object, e As EventArgs) Handles m_Instance.RecordingStopped
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.RecordingStopped))
        NodeLogging.WriteInfo("RecordingStopped")
    End Sub

    ''' <summary>
    ''' Uses the message overload that takes the password and URL directly, with no explicit message
    ''' type.
    ''' </summary>
    Private Sub m_Instance_MeetingInfo(sender As Object, e As ZoomMeetingInfoEventArgs) Handles m_Instance.MeetingInfo
        m_Node.SendMessage(New ZoomNodeMessage(e.Password, e.URL))
    End Sub

    Private Sub m_Instance_RecordingRejected(sender As Object, e As EventArgs) Handles m_Instance.RecordingRejected
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.RecordingRejected))
        NodeLogging.WriteInfo("RecordingRejected")
    End Sub

    Private Sub m_Instance_RecordingReady(sender As Object, e As EventArgs) Handles m_Instance.RecordingReady
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.RecordingReady))
        NodeLogging.WriteInfo("RecordingReady")
    End Sub

    ''' <summary>
    ''' The parent is notified before Close runs, because Close disposes the node and the message
    ''' could not be sent afterwards.
    ''' </summary>
    Private Sub m_Instance_MeetingEnded(sender As Object, e As EventArgs) Handles m_Instance.MeetingEnded
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.MeetingEnded))

        Close()
    End Sub

    Private Sub m_Instance_MeetingFailed(sender As Object, e As ZoomErrorEventArgs) Handles m_Instance.MeetingFailed
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.MeetingFailed, e.Error))
    End Sub

    ''' <summary>
    ''' Shutdown in two stages, each in its own Try so that a failure in instance teardown does not
    ''' stop node disposal or exit. An active recording is stopped before the meeting.
    ''' </summary>
    Public Sub Close()
        Try
            If m_Instance IsNot Nothing Then
                NodeLogging.WriteInfo("InstanceBeginDispose")
                If m_Instance.IsRecording Then
                    m_Instance.StopRecording()
                End If

                ' When TryStopMeeting returns True, Close returns at once. The instance stays
                ' alive, the node stays open and the application does not exit, so completion
                ' depends on a later Close call such as the one in MeetingEnded.
                If m_Instance.TryStopMeeting Then
                    Return
                End If
                ' Clearing the field after Dispose makes a repeated Close skip this stage, and
                ' queued commands find Nothing instead of a disposed instance.
                m_Instance.Dispose()
                m_Instance = Nothing
                NodeLogging.WriteInfo("InstanceDisposed")
            End If
        Catch ex As Exception
            NodeLogging.WriteError(ex, "Close")
        End Try

        Try
            NodeLogging.WriteInfo("NodeExiting")
            If m_Node IsNot Nothing Then
                m_Node.Dispose()
                m_Node = Nothing
            End If
        Catch ex As Exception
            NodeLogging.WriteError(ex, "Close")
        End Try


        ' Ends the message loop started for this context even if either teardown stage failed.
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Pipe loss ends the session. Close is queued to the UI thread so instance teardown runs there
    ''' rather than on the thread that detected the pipe end.
    ''' </summary>
    Private Sub m_Node_Ended(sender As Object, e As EventArgs) Handles m_Node.Ended
        BeginInvoke(
            Sub()
                NodeLogging.WriteWarning("PipeEnded")
                Close()
            End Sub)
    End Sub

    Private Sub m_Instance_SelfUser(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.SelfUser
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.SelfUser, e.UserId))
        NodeLogging.WriteInfo("SelfUser: " & e.UserId)
    End Sub

    ''' <summary>
    ''' The text slot is sent empty; only the width and height are meaningful for VideoInit.
    ''' </summary>
    Private Sub m_Instance_VideoSourceInitialized(sender As Object, e As ZoomVideoEventArgs) Handles m_Instance.VideoSourceInitialized
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.VideoInit, "", e.Width, e.Height))
        NodeLogging.WriteInfo("VideoSourceInitialized: " & e.Width & "x" & e.Height)
    End Sub

    Private Sub m_Instance_VideoSourceStarted(sender As Object, e As EventArgs) Handles m_Instance.VideoSourceStarted
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.VideoStart))
        NodeLogging.WriteInfo("VideoSourceStarted")
    End Sub

    Private Sub m_Instance_VideoSourceStopped(sender As Object, e As EventArgs) Handles m_Instance.VideoSourceStopped
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.VideoStop))
        NodeLogging.WriteInfo("VideoSourceStopped")
    End Sub

    ''' <summary>
    ''' After the parent is told, all audio sessions are muted. A failure there is only logged, so
    ''' the event still counts as handled.
    ''' </summary>
    Private Sub m_Instance_AudioSourceStarted(sender As Object, e As EventArgs) Handles m_Instance.AudioSourceStarted
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.AudioStart))
        NodeLogging.WriteInfo("AudioSourceStarted")

        Try
            WASAPIHelper.MuteAllSessions()
        Catch ex As Exception
            NodeLogging.WriteError(ex, "MuteAllSessions")
        End Try
    End Sub

    Private Sub m_Instance_AudioSourceStopped(sender As Object, e As EventArgs) Handles m_Instance.AudioSourceStopped
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.AudioStop))
        NodeLogging.WriteInfo("AudioSourceStopped")
    End Sub

    ''' <summary>
    ''' The chat type is always sent as Chat regardless of the event.
    ''' </summary>
    Private Sub m_Instance_ChatReceived(sender As Object, e As ZoomChatEventArgs) Handles m_Instance.ChatReceived
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.Chat, e.UserId, e.Message, ZoomChatMessageType.Chat))
        NodeLogging.WriteInfo("ChatReceived: " & e.UserId)
    End Sub

    ''' <summary>
    ''' Questions and answers share one message layout: primary text, sender, then question. For a
    ''' question the third slot is empty; for an answer it repeats the question being answered.
    ''' </summary>
    Private Sub m_Instance_QuestionReceived(sender As Object, e As ZoomQAEventArgs) Handles m_Instance.QuestionReceived
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.Question, e.Question, e.Sender, ""))
        NodeLogging.WriteInfo("QuestionReceived: " & e.Question & "," & e.Sender)
    End Sub

    Private Sub m_Instance_AnswerReceived(sender As Object, e As ZoomQAEventArgs) Handles m_Instance.AnswerReceived
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.Answer, e.Answer, e.Sender, e.Question))
        NodeLogging.WriteInfo("AnswerReceived: " & e.Answer & "," & e.Sender & "," & e.Question)
    End Sub

    Private Sub m_Instance_NoticeReceived(sender As Object, e As ZoomNoticeEventArgs) Handles m_Instance.NoticeReceived
        m_Node.SendMessage(New ZoomNodeMessage(e.Type, e.Message))
        NodeLogging.WriteInfo("NoticeReceived: " & e.Type.ToString & "," & e.Message)
    End Sub

    Private Sub m_Instance_TestResult(sender As Object, e As ZoomTestEventArgs) Handles m_Instance.TestResult
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.TestResult, e.Result))
        NodeLogging.WriteInfo("TestResult: " & e.Result)
    End Sub

    Private Sub m_Instance_GetStatusResult(sender As Object, e As ZoomStatusEventArgs) Handles m_Instance.GetStatusResult
        ' The last numeric field is unused here and sent as 0.
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.GetStatusResult, e.Type, e.Status, 0))
        NodeLogging.WriteInfo("GetStatusResult: " & e.Type.ToString & "," & e.Status)
    End Sub

    ''' <summary>
    ''' Hand events map onto the question message types: a lowered hand is sent as QuestionDropped
    ''' and a raised hand as QuestionUp.
    ''' </summary>
    Private Sub m_Instance_UserLowerHand(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.UserLowerHand
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.QuestionDropped, e.UserId))
        NodeLogging.WriteInfo("LowerHand: " & e.UserId)
    End Sub

    Private Sub m_Instance_UserRaiseHand(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.UserRaiseHand
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.QuestionUp, e.UserId))
        NodeLogging.WriteInfo("RaiseHand: " & e.UserId)
    End Sub

    Private Sub m_Instance_MeetingPasswordIncorrect(sender As Object, e As EventArgs) Handles m_Instance.MeetingPasswordIncorrect
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.MeetingPasswordIncorrect))
        NodeLogging.WriteWarning("MeetingPasswordIncorrect")
    End Sub

    Private Sub m_Instance_SharingStarted(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.SharingStarted
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.ShareStart, e.UserId))
        NodeLogging.WriteInfo("SharingStarted: " & e.UserId)
    End Sub

    Private Sub m_Instance_SharingStopped(sender As Object, e As ZoomMeetingEventArgs) Handles m_Instance.SharingStopped
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.ShareStop, e.UserId))
        NodeLogging.WriteInfo("SharingStopped: " & e.UserId)
    End Sub

    Private Sub m_Instance_ParticipantsReset(sender As Object, e As EventArgs) Handles m_Instance.ParticipantsReset
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.ParticipantsReset))
        NodeLogging.WriteInfo("ParticipantsReset")
    End Sub

    Private Sub m_Instance_GenericEventReceived(sender As Object, e As ZoomGenericEventArgs) Handles m_Instance.GenericEventReceived
        ' Forwarded without logging, unlike most events here.
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.GenericEvent, e.EventName, e.UserId, e.Status))
    End Sub

    Private Sub m_Instance_LanguageAvailable(sender As Object, e As ZoomLanguageEventArgs) Handles m_Instance.LanguageAvailable
        ' The language ID fills the first numeric field, a fixed 0 fills the second, and the name
        ' goes in the text slot.
        m_Node.SendMessage(New ZoomNodeMessage(ZoomNodeMessageType.Language, e.ID, 0, e.Name))
    End Sub
End Class
