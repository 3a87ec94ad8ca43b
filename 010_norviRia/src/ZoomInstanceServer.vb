' Wraps one native meeting instance. The constructor initializes the shared native plugin on first
' use, creates an instance from meeting credentials and a callback pointer, and counts live
' instances. Every native event arrives through Callback, which turns it into the base class's On
' notifications: raw audio and video pass straight through, and all other events are handled under
' one lock. Outgoing calls pass the native handle and report failures through OnException instead
' of throwing. DisposeInternal destroys the handle and cleans up the plugin when the last instance
' goes.
Imports System.Runtime.InteropServices

Public Class ZoomInstanceServer

    Inherits ZoomInstanceBase

    ''' <summary>
    ''' This flag is shared, so only the first instance constructed initializes the plugin. Its
    ''' ui choice sets the initialization flags for every later instance until the last is disposed.
    ''' </summary>
    Private Shared m_Initialized As Boolean = False
    ''' <summary>
    ''' The live instance count is changed with Interlocked, and reaching zero in DisposeInternal
    ''' triggers plugin cleanup.
    ''' </summary>
    Private Shared m_InstanceCount As Integer = 0
    ''' <summary>
    ''' The delegate is kept in a field so it stays reachable while this object lives. The native
    ''' side holds only a function pointer to it, and the garbage collector does not track that
    ''' pointer.
    ''' </summary>
    Private m_Callback As New vMixZoomPluginUnmanaged.ZoomCallback(AddressOf Callback)
    ''' <summary>
    ''' The native handle is written by CreateInstance through its ByRef argument and set to zero on
    ''' dispose.
    ''' </summary>
    Private m_Instance As IntPtr
    ''' <summary>
    ''' Serializes the non-media callback events of this instance with one another.
    ''' </summary>
    Private m_Sync As New Object
    ''' <summary>
    ''' Video and audio sends use separate locks, so sends of one kind run one at a time without
    ''' blocking the other kind.
    ''' </summary>
    Private m_SyncVideo As New Object
    Private m_SyncAudio As New Object

    Public Sub New(ByVal meeting As ULong, ByVal meetingPassword As String, ByVal displayName As String, ByVal jwt As String, ByVal zak As String, ByVal join As Boolean, ByVal ui As Boolean, ByVal streaming As Boolean)
        Dim res As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.SDKERR.SDKERR_UNKNOWN
        If Not m_Initialized Then
            ' Only ui set to False changes the flags; with ui True the plugin is initialized with
            ' 0.
            Dim flags As Integer = 0
            If Not ui Then flags = 32
            res = vMixZoomPluginUnmanaged.ZoomPlugin_Initialize(flags)
            ' On failure m_Initialized stays False, so the next construction attempts
            ' initialization again.
            If res <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
                Throw New ZoomException("InitializeError: " & res.ToString(), ZoomExceptionSource.Initialization)
            End If
            m_Initialized = True
        End If

        Dim props As New vMixZoomPluginUnmanaged.ZoomInstanceProperties
        props.MeetingNumber = meeting
        props.MeetingPassword = meetingPassword
        props.JWTToken = jwt
        props.UserDisplayName = displayName
        props.ZAKToken = zak
        If join Then
            props.Mode = vMixZoomPluginUnmanaged.ZoomInstanceMode.ZIM_Join
        Else
            props.Mode = vMixZoomPluginUnmanaged.ZoomInstanceMode.ZIM_Start
        End If
        ' The function pointer comes from the kept delegate field, which ties its validity to this
        ' object's lifetime.
        props.Callback = Marshal.GetFunctionPointerForDelegate(m_Callback)
        If streaming Then
            props.RecordingMode = vMixZoomPluginUnmanaged.ZoomRecordingMode.Streaming
        Else
            props.RecordingMode = vMixZoomPluginUnmanaged.ZoomRecordingMode.Recording
        End If

        ' A failure here throws before the increment below, so a failed construction is never
        ' counted.
        res = vMixZoomPluginUnmanaged.ZoomPlugin_CreateInstance(props, m_Instance)
        If res <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
            Throw New ZoomException("AuthenticateError: " & res.ToString(), ZoomExceptionSource.Authentication)
        End If
        ' The count is incremented only after both native steps succeed. DisposeInternal
        ' decrements it once for each instance whose handle is nonzero.
        System.Threading.Interlocked.Increment(m_InstanceCount)
    End Sub

    Public Overrides Sub SubscribeVideo(ByVal uId As UInteger, ByVal resolution As ZoomResolution, ByVal typ As ZoomDataType)
        ' A failure is reported through OnException rather than thrown, and the base-class
        ' bookkeeping runs only when the native call returns 0.
        Dim res As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_SubscribeRawVideo(m_Instance, uId, resolution, typ)
        If res <> 0 Then
            OnException(New ZoomException("SubscribeVideoError: " & res, ZoomExceptionSource.SubscribeVideo))
        Else
            MyBase.SubscribeVideo(uId, resolution, typ)
        End If
    End Sub

    Public Overrides Sub UnsubscribeVideo(ByVal uID As UInteger, ByVal typ As ZoomDataType)
        ' Mirrors SubscribeVideo: the base class is updated only on a native result of 0.
        Dim res As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_UnsubscribeRawVideo(m_Instance, uID, typ)
        If res <> 0 Then
            OnException(New ZoomException("UnsubscribeVideoError: " & res, ZoomExceptionSource.UnsubscribeVideo))
        Else
            MyBase.UnsubscribeVideo(uID, typ)
        End If
    End Sub

    Public Overrides Sub SendVideo(ByVal p As IntPtr, ByVal len As Integer, ByVal width As Integer, ByVal height As Integer, ByVal fmt As ZoomFrameDataFormat)
        ' The check runs before the lock is taken, so frames that arrive before the base-class
        ' video-started flag is set are dropped without reaching native code.
        If Not m_VideoStarted Then Exit Sub
        SyncLock m_SyncVideo
            Dim res As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_SendVideo(m_Instance, p, len, width, height, fmt)
            If res <> 0 Then
                OnException(New ZoomException("SendVideoError: " & res, ZoomExceptionSource.SendVideo))
            End If
        End SyncLock
    End Sub

    Public Overrides Sub SendAudio(ByVal p As IntPtr, ByVal len As Integer, ByVal sampleRate As Integer, ByVal channels As Integer)
        If Not m_AudioStarted Then Exit Sub
        ' Concurrent audio sends are serialized here, while video sends proceed under their own
        ' lock.
        SyncLock m_SyncAudio
            Dim res As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_SendAudio(m_Instance, p, len, sampleRate, channels)
            If res <> 0 Then
                OnException(New ZoomException("SendAudioError: " & res, ZoomExceptionSource.SendAudio))
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Native code invokes this for every event of the instance. It always returns 0. Any exception
    ''' is caught and reported as a Callback-source ZoomException, so none propagates back across
    ''' the native boundary.
    ''' </summary>
    Private Function Callback(ByRef props As vMixZoomPluginUnmanaged.ZoomCallbackProperties) As Integer
        Try
            ' Result is cast to SDKERR for logging and for the authentication and meeting-failed
            ' branches.
            Dim r As vMixZoomPluginUnmanaged.SDKERR = CType(props.Result, vMixZoomPluginUnmanaged.SDKERR)

            ' Every event is logged except raw audio, raw video and notices. Notices are logged
            ' further down together with their decoded text.
            If props.Event <> vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawVideo And props.Event <> vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudio And props.Event <> vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudioShared And props.Event <> vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudioMixed And props.Event <> vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_Notice Then NodeLogging.WriteInfo(props.Event.ToString() & "," & props.Id & "," & r.ToString() & "," & props.Status)

            Select Case props.Event
                ' Raw media events are dispatched without taking m_Sync, so slower control events
                ' cannot hold them back.
                Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudio
                    OnAudioReceived(New ZoomAudioEventArgs(props.Id, props.Data, props.DataLen, props.WidthSampleRate, props.HeightChannels))

                Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudioMixed
                    OnAudioReceived(New ZoomAudioEventArgs(props.Id, props.Data, props.DataLen, props.WidthSampleRate, props.HeightChannels))

                Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawAudioShared
                    ' Shared audio always uses user id 1 in place of props.Id.
                    OnAudioReceived(New ZoomAudioEventArgs(1UI, props.Data, props.DataLen, props.WidthSampleRate, props.HeightChannels))

                Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RawVideo
                    ' Status is reused as the data kind: 0 maps to Video and 1 to Share.
                    ' WidthSampleRate and HeightChannels carry the frame size here.
                    OnVideoReceived(New ZoomVideoEventArgs(props.Id, props.Data, props.DataLen, CType(props.Status, ZoomDataType), props.WidthSampleRate, props.HeightChannels, props.Rotation))

                Case Else
                    ' Every remaining event is handled while holding m_Sync, so their handlers
                    ' never overlap within this instance.
                    SyncLock m_Sync
                        Select Case props.Event
                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_LanguageAvailable
                                ' A language without a name pointer is skipped entirely.
                                If props.String1 <> IntPtr.Zero Then
                                    Dim name As String = Marshal.PtrToStringUni(props.String1)
                                    NodeLogging.WriteInfo("LanguageAvailable: " & props.Param1 & "," & name)
                                    OnLanguageAvailable(props.Param1, name)
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_Notice
                                If props.String1 <> IntPtr.Zero Then
                                    Dim notice As String = Marshal.PtrToStringUni(props.String1)
                                    NodeLogging.WriteInfo(props.Event.ToString() & "," & props.Id & "," & r.ToString() & "," & notice & "," & props.Status)
                                    ' Only the two active-video notice names become generic
                                    ' events; any other notice text is only logged.
                                    Select Case notice
                                        Case ZoomGenericEvents.onActiveSpeakerVideoUserChanged.ToString(), ZoomGenericEvents.onActiveVideoUserChanged.ToString()
                                            OnGenericEventReceived(notice, props.Id, props.Status)
                                    End Select
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_AuthResult
                                ' The meeting is started from this authentication callback, so
                                ' starting depends on authentication succeeding first. A failed
                                ' start and a failed authentication are both reported, not thrown.
                                If r = vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
                                    r = vMixZoomPluginUnmanaged.ZoomPlugin_StartMeeting(m_Instance)
                                    If r <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
                                        OnException(New ZoomException("StartMeetingError: " & r.ToString(), ZoomExceptionSource.StartMeeting))
                                    End If
                                Else
                                    OnException(New ZoomException("AuthError: " & r.ToString(), ZoomExceptionSource.Authentication))
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_MeetingStatus
                                ' Only four statuses are acted on, and all other meeting statuses
                                ' are ignored. A FAILED status passes the Result code, converted
                                ' to Integer, on to OnMeetingFailed.
                                Dim status As vMixZoomPluginUnmanaged.ZoomMeetingStatus = CType(props.Status, vMixZoomPluginUnmanaged.ZoomMeetingStatus)
                                If status = vMixZoomPluginUnmanaged.ZoomMeetingStatus.MEETING_STATUS_INMEETING Then
                                    OnMeetingStarted()
                                ElseIf status = vMixZoomPluginUnmanaged.ZoomMeetingStatus.MEETING_STATUS_ENDED Then
                                    OnMeetingEnded()
                                ElseIf status = vMixZoomPluginUnmanaged.ZoomMeetingStatus.MEETING_STATUS_JOIN_BREAKOUT_ROOM Or status = vMixZoomPluginUnmanaged.ZoomMeetingStatus.MEETING_STATUS_LEAVE_BREAKOUT_ROOM Then
                                    OnParticipantsReset()
                                ElseIf status = vMixZoomPluginUnmanaged.ZoomMeetingStatus.MEETING_STATUS_FAILED Then
                                    OnMeetingFailed(CInt(r))
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RecordingReady
                                OnRecordingReady()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_ChatMessage
                                OnChatReceived(props.Id, Marshal.PtrToStringUni(props.String1))

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_Question
                                OnQuestionReceived(Marshal.PtrToStringUni(props.String2), Marshal.PtrToStringUni(props.String1))

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_Answer
                                OnAnswerReceived(Marshal.PtrToStringUni(props.String2), Marshal.PtrToStringUni(props.String1), Marshal.PtrToStringUni(props.String3))

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RecordingRejected
                                OnRecordingRejected()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_UserJoin
                                ' A join without a name pointer raises nothing. The avatar
                                ' defaults to an empty string, and the unique id falls back to the
                                ' numeric id as text. For example, Id 16778241 with String3
                                ' missing or empty gives uniqueID "16778241".
                                If props.String1 <> IntPtr.Zero Then
                                    Dim name As String = Marshal.PtrToStringUni(props.String1)
                                    Dim avatar As String = ""
                                    Dim uniqueID As String = props.Id.ToString
                                    If props.String2 <> IntPtr.Zero Then
                                        avatar = Marshal.PtrToStringUni(props.String2)
                                    End If
                                    If props.String3 <> IntPtr.Zero Then
                                        uniqueID = Marshal.PtrToStringUni(props.String3)
                                        If String.IsNullOrEmpty(uniqueID) Then
                                            uniqueID = props.Id.ToString
                                        End If
                                    End If
                                    OnUserJoined(props.Id, uniqueID, name, avatar)
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_UserLeave
                                OnUserLeft(props.Id)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_SelfUserId
                                OnSelfUser(props.Id)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_RecordingStatus
                                ' Only start and stop map to events; every other recording status
                                ' is ignored.
                                Dim s As vMixZoomPluginUnmanaged.ZoomRecordingStatus = CType(props.Status, vMixZoomPluginUnmanaged.ZoomRecordingStatus)
                                If s = vMixZoomPluginUnmanaged.ZoomRecordingStatus.Recording_Start Then
                                    OnRecordingStarted()
                                ElseIf s = vMixZoomPluginUnmanaged.ZoomRecordingStatus.Recording_Stop Then
                                    OnRecordingStopped()
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_StreamingStatus
                                ' Live streaming reuses the recording events: in progress raises
                                ' OnRecordingStarted and ended raises OnRecordingStopped, matching
                                ' the Streaming mode chosen in the constructor.
                                Dim s As vMixZoomPluginUnmanaged.ZoomStreamingStatus = CType(props.Status, vMixZoomPluginUnmanaged.ZoomStreamingStatus)
                                If s = vMixZoomPluginUnmanaged.ZoomStreamingStatus.LiveStreamStatus_InProgress Then
                                    OnRecordingStarted()
                                ElseIf s = vMixZoomPluginUnmanaged.ZoomStreamingStatus.LiveStreamStatus_Ended Then
                                    OnRecordingStopped()
                                End If

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_MeetingInfo
                                ' A missing pointer leaves its value as an empty string rather
                                ' than Nothing.
                                Dim pass As String = ""
                                Dim url As String = ""
                                If props.String1 <> IntPtr.Zero Then pass = Marshal.PtrToStringUni(props.String1)
                                If props.String2 <> IntPtr.Zero Then url = Marshal.PtrToStringUni(props.String2)
                                OnMeetingInfo(pass, url)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_VideoSourceInit
                                ' Carries the video source's width and height in the shared size
                                ' fields.
                                OnVideoSourceInitialized(props.WidthSampleRate, props.HeightChannels)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_VideoSourceStart
                                OnVideoSourceStarted()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_VideoSourceStop
                                OnVideoSourceStopped()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_AudioSourceStart
                                OnAudioSourceStarted()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_AudioSourceStop
                                OnAudioSourceStopped()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_AllLowerHand
                                OnAllLowerHand()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_UserRaiseHand
                                OnUserRaiseHand(props.Id)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_UserLowerHand
                                OnUserLowerHand(props.Id)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_MeetingPasswordIncorrect
                                OnMeetingPasswordIncorrect()

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_SharingStarted
                                OnSharingStarted(props.Id)

                            Case vMixZoomPluginUnmanaged.ZoomCallbackEvent.ZCE_SharingStopped
                                OnSharingStopped(props.Id)

                        End Select
                    End SyncLock
            End Select
        Catch ex As Exception
            ' Wrapping the caught exception keeps its message and sets it as the inner exception.
            OnException(New ZoomException(ex, ZoomExceptionSource.Callback))
        End Try
        Return 0
    End Function

    Public Overrides Sub StartRecording()
        ' Errors are reported through OnException, and the caller gets no return value.
        Dim r As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.ZoomPlugin_StartRawRecording(m_Instance)
        If r <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
            OnException(New ZoomException("StartRecordingError: " & r.ToString(), ZoomExceptionSource.StartRecording))
        End If
    End Sub

    Public Overrides Sub StopRecording()
        Dim r As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.ZoomPlugin_StopRawRecording(m_Instance)
        If r <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
            OnException(New ZoomException("StopRecordingError: " & r.ToString(), ZoomExceptionSource.StopRecording))
        End If
    End Sub

    Public Overrides Sub StopMeeting()
        Dim r As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.ZoomPlugin_StopMeeting(m_Instance)
        If r <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
            OnException(New ZoomException("StopMeetingError: " & r.ToString(), ZoomExceptionSource.StopMeeting))
        End If
    End Sub

    Public Function TryStopMeeting() As Boolean
        ' Calls native stop only while the base-class in-meeting flag is set. It returns True only
        ' for a native result of 0, and unlike StopMeeting it raises no exception event on
        ' failure.
        If m_InMeeting Then
            Dim r As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_StopMeeting(m_Instance)
            If r = 0 Then
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' The instance is destroyed before Cleanup, which runs once the last instance is gone.
    ''' Zeroing m_Instance makes a second dispose skip straight to the base class.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Instance <> IntPtr.Zero Then
            Dim r As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS
            vMixZoomPluginUnmanaged.ZoomPlugin_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            ' Decrement returns the new value, so only the dispose that takes the count from 1 to
            ' 0 runs Cleanup.
            If System.Threading.Interlocked.Decrement(m_InstanceCount) = 0 Then
                r = vMixZoomPluginUnmanaged.ZoomPlugin_Cleanup()
                NodeLogging.WriteInfo("ZoomCleanup: " & r.ToString())
                ' Clearing the flag lets the next constructor initialize the plugin again, using
                ' its own ui setting.
                m_Initialized = False
            End If
        End If
        ' The base disposal runs even when the handle was already zero.
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Sub SendChat(ByVal recipient As UInteger, ByVal message As String, ByVal typ As ZoomChatMessageType)
        ' The native argument order puts the message before the recipient.
        Dim r As vMixZoomPluginUnmanaged.SDKERR = vMixZoomPluginUnmanaged.ZoomPlugin_SendChat(m_Instance, message, recipient, typ)
        If r <> vMixZoomPluginUnmanaged.SDKERR.SDKERR_SUCCESS Then
            OnException(New ZoomException("SendChatError: " & r.ToString(), ZoomExceptionSource.SendChat))
        End If
    End Sub

    Public Overrides Sub GetNotice(ByVal typ As ZoomNoticeType)
        ' A null pointer means there is no notice text, and then no event is raised.
        Dim ptr As IntPtr = vMixZoomPluginUnmanaged.ZoomPlugin_GetNotice(m_Instance, typ)
        If ptr <> IntPtr.Zero Then OnNoticeReceived(typ, Marshal.PtrToStringUni(ptr))
    End Sub

    Public Overrides Sub ShowInterface(ByVal typ As ZoomInterfaceType, ByVal x As Integer, ByVal y As Integer)
        ' The native result is neither checked nor reported.
        vMixZoomPluginUnmanaged.ZoomPlugin_ShowInterface(m_Instance, typ, x, y)
    End Sub

    Public Overrides Sub Test(ByVal param As Integer)
        ' The native return value is passed on unchanged, whether it signals success or failure.
        Dim r As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_Test(m_Instance, param)
        OnTestResult(r)
    End Sub

    Public Overrides Sub GetStatus(ByVal typ As ZoomStatusType)
        ' The raw native result is paired with the requested type, with no error check.
        Dim r As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_GetStatus(m_Instance, typ)
        OnGetStatusResult(typ, r)
    End Sub

    Public Overrides Sub ConfigureSetting(ByVal typ As ZoomSettingType, ByVal iValue As Integer, ByVal szValue As String)
        ' The result is only logged, along with the setting type and both values. No exception
        ' event is raised.
        Dim r As Integer = vMixZoomPluginUnmanaged.ZoomPlugin_ConfigureSetting(m_Instance, typ, iValue, szValue)
        NodeLogging.WriteInfo(typ.ToString() & "," & iValue & "," & szValue & "," & r)
    End Sub

End Class
