''' <summary>
''' Tracks meeting state (participants, the reported self user ID, open window handles, and meeting,
''' recording and media-source flags) and turns protected On* calls from derived classes into public
''' events. Derived classes implement the MustOverride control methods and call the On* methods as
''' notifications arrive; each On* method updates the shared state first and raises its event after.
''' The participant list and the window list are each locked on the list object itself, and readers
''' get either a first-match lookup or an array snapshot. Join and self-user notices may come in
''' either order: both OnSelfUser and OnUserJoined apply the self mark.
''' </summary>
Public MustInherit Class ZoomInstanceBase
    Inherits InteropBase
    '' Zoom instane class. Do not pass interop specific structs to upstream class. Keep translation to C# friendly structs here
#Region "EVENT DEFINITIONS"
    ''' <summary>
    ''' Each event is raised only by the protected On* methods below, with this instance as sender;
    ''' a VB event can only be raised inside its declaring class, so derived classes must go through
    ''' those methods.
    ''' </summary>
    Public Event VideoReceived(sender As Object, e As ZoomVideoEventArgs)
    Public Event AudioReceived(sender As Object, e As ZoomAudioEventArgs)
    Public Event ChatReceived(sender As Object, e As ZoomChatEventArgs)
    Public Event QuestionReceived(sender As Object, e As ZoomQAEventArgs)
    Public Event AnswerReceived(sender As Object, e As ZoomQAEventArgs)
    Public Event MeetingStarted(sender As Object, e As EventArgs)
    Public Event MeetingEnded(sender As Object, e As EventArgs)
    Public Event MeetingFailed(sender As Object, e As ZoomErrorEventArgs)
    Public Event ParticipantsReset(sender As Object, e As EventArgs)
    Public Event UserJoined(sender As Object, e As ZoomUserEventArgs)
    Public Event UserLeft(sender As Object, e As ZoomMeetingEventArgs)
    '' Special events
    Public Event InstanceException(sender As Object, e As ZoomExceptionEventArgs)
    Public Event RecordingStarted(sender As Object, e As EventArgs)
    Public Event RecordingStopped(sender As Object, e As EventArgs)
    '' Control events
    Public Event MeetingInfo(sender As Object, e As ZoomMeetingInfoEventArgs)
    Public Event RecordingRejected(sender As Object, e As EventArgs)
    Public Event RecordingReady(sender As Object, e As EventArgs)
    Public Event SelfUser(sender As Object, e As ZoomMeetingEventArgs)
    '' Data events
    Public Event VideoSourceInitialized(sender As Object, e As ZoomVideoEventArgs)
    Public Event VideoSourceStarted(sender As Object, e As EventArgs)
    Public Event AudioSourceStarted(sender As Object, e As EventArgs)
    Public Event VideoSourceStopped(sender As Object, e As EventArgs)
    Public Event AudioSourceStopped(sender As Object, e As EventArgs)
    Public Event NoticeReceived(sender As Object, e As ZoomNoticeEventArgs)
    Public Event TestResult(sender As Object, e As ZoomTestEventArgs)
    Public Event GetStatusResult(sender As Object, e As ZoomStatusEventArgs)
    '' Hand
    Public Event UserLowerHand(sender As Object, e As ZoomMeetingEventArgs)
    Public Event UserRaiseHand(sender As Object, e As ZoomMeetingEventArgs)
    '' Sharing
    Public Event SharingStarted(sender As Object, e As ZoomMeetingEventArgs)
    Public Event SharingStopped(sender As Object, e As ZoomMeetingEventArgs)
    '' Windows
    Public Event WindowCreated(sender As Object, e As ZoomWindowEventArgs)
    Public Event WindowDestroyed(sender As Object, e As ZoomWindowEventArgs)
    '' SDK announcement
    Public Event MeetingPasswordIncorrect(sender As Object, e As EventArgs)
    Public Event GenericEventReceived(sender As Object, e As ZoomGenericEventArgs)
    Public Event LanguageAvailable(sender As Object, e As ZoomLanguageEventArgs)
#End Region '' EVENT DEFINITIONS

#Region "INTENRAL STATE"
    ''' <summary>
    ''' Entries are not removed when a user leaves: they are marked as left and reused on rejoin,
    ''' and only OnParticipantsReset empties the list.
    ''' </summary>
    Protected m_Participants As List(Of ZoomParticipant) = New List(Of ZoomParticipant)
    Protected m_VideoStarted As Boolean
    Protected m_AudioStarted As Boolean
    ''' <summary>
    ''' Turned on only by OnRecordingStarted and off only by OnRecordingStopped; calling
    ''' StartRecording or StopRecording does not change it.
    ''' </summary>
    Protected m_Recording As Boolean 'set by recording known (if status request is send)
    Protected m_InMeeting As Boolean
    Public ReadOnly Property InMeeting() As Boolean
        Get
            Return m_InMeeting
        End Get
    End Property
    Public ReadOnly Property IsRecording() As Boolean
        Get
            Return m_Recording
        End Get
    End Property
    ''' <summary>
    ''' Zero means no self user reported yet; UpdateParticipantsSelfId does nothing while it is
    ''' zero.
    ''' </summary>
    Private m_SelfUserID As UInteger
    ''' <summary>
    ''' Holds each window handle at most once, because OnWindowCreated skips handles already
    ''' present.
    ''' </summary>
    Private m_ActiveWindows As List(Of Int64) = New List(Of Long)
    ''' <summary>
    ''' Returns the number of tracked handles, not the handles themselves.
    ''' </summary>
    Public Function GetActiveWindows() As Integer
        SyncLock m_ActiveWindows
            Return m_ActiveWindows.Count
        End SyncLock
    End Function
#Region "PARTICIPANTS" '' participants list common logic
    ''' <summary>
    ''' Linear search where the first match wins; participants who already left are still found, and
    ''' Nothing comes back only when no entry has this unique ID.
    ''' </summary>
    Public Function GetParticipantByUniqueID(uid As String) As ZoomParticipant
        SyncLock m_Participants
            For Each p As ZoomParticipant In m_Participants
                If (p.UniqueID = uid) Then
                    Return p
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Same first-match search keyed on the numeric user ID; OnUserLeft and the hand, sharing and
    ''' subscribe methods use this lookup.
    ''' </summary>
    Public Function GetParticipantByID(id As UInteger) As ZoomParticipant
        SyncLock m_Participants
            For Each p As ZoomParticipant In m_Participants
                If (p.UserID = id) Then
                    Return p
                End If
            Next
        End SyncLock
        Return Nothing
    End Function
    ''' <summary>
    ''' Marks every entry whose ID equals the self ID and clears the mark on all others. Example:
    ''' self ID 7 with entries 3 and 7 sets entry 7 and resets entry 3.
    ''' </summary>
    Private Sub UpdateParticipantsSelfId()
        If (m_SelfUserID > 0) Then '' can only be done if self user was already sent otherwise we could disable self of a real user that we don't know about.
            SyncLock m_Participants
                For Each p As ZoomParticipant In m_Participants
                    If (m_SelfUserID = p.UserID) Then
                        p.SetSelf()
                    Else
                        p.ResetSelf()
                    End If
                Next
            End SyncLock
        End If
    End Sub
    '' Get thread save copy
    Public Function GetParticipants() As ZoomParticipant()
        ' Taking the array under the lock lets callers enumerate the result while joins and resets
        ' change the list.
        Dim a As ZoomParticipant() = Nothing
        SyncLock m_Participants
            a = m_Participants.ToArray()
        End SyncLock
        Return a
    End Function
#End Region

#End Region

#Region "INSTANCE CONTROL"
    ''' <summary>
    ''' Derived classes carry out these requests; the base keeps no state for them, and results come
    ''' back only through the matching On* calls.
    ''' </summary>
    Public MustOverride Sub SendVideo(p As IntPtr, len As Integer, width As Integer, height As Integer, fmt As ZoomFrameDataFormat)
    Public MustOverride Sub SendAudio(p As IntPtr, len As Integer, sampleRate As Integer, channels As Integer)
    Public MustOverride Sub SendChat(recipient As UInteger, message As String, typ As ZoomChatMessageType)
    Public MustOverride Sub StartRecording()
    Public MustOverride Sub StopRecording()
    Public MustOverride Sub StopMeeting()
    Public MustOverride Sub GetNotice(typ As ZoomNoticeType)
    Public MustOverride Sub ShowInterface(typ As ZoomInterfaceType, x As Integer, y As Integer)
    Public MustOverride Sub Test(param As Integer)
    Public MustOverride Sub GetStatus(typ As ZoomStatusType)
    Public MustOverride Sub ConfigureSetting(typ As ZoomSettingType, iValue As Integer, szValue As String)
#End Region '' INSTANCE CONTROL

#Region "CUSTOM EVENTS" '' Used for callbacks from callback class or calls that do not send special interop events
    Protected Sub OnMeetingPasswordIncorrect()
        RaiseEvent MeetingPasswordIncorrect(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' The ID is stored before the participant update so that UpdateParticipantsSelfId sees the new
    ''' value, and entries are already marked when SelfUser handlers run.
    ''' </summary>
    Protected Sub OnSelfUser(u As UInteger)
        m_SelfUserID = u
        UpdateParticipantsSelfId()
        RaiseEvent SelfUser(Me, New ZoomMeetingEventArgs(u))
    End Sub
    ''' <summary>
    ''' A repeated handle is not added twice, but WindowCreated is still raised for it each time.
    ''' </summary>
    Protected Sub OnWindowCreated(h As Int64)
        SyncLock m_ActiveWindows
            If Not m_ActiveWindows.Contains(h) Then
                m_ActiveWindows.Add(h)
            End If
        End SyncLock
        RaiseEvent WindowCreated(Me, New ZoomWindowEventArgs(h))
    End Sub
    ''' <summary>
    ''' WindowDestroyed is raised even for a handle that was never tracked.
    ''' </summary>
    Protected Sub OnWindowDestroyed(h As Int64)
        SyncLock m_ActiveWindows
            If m_ActiveWindows.Contains(h) Then
                m_ActiveWindows.Remove(h)
            End If
        End SyncLock
        RaiseEvent WindowDestroyed(Me, New ZoomWindowEventArgs(h))
    End Sub
    Protected Sub OnTestResult(result As Int32)
        RaiseEvent TestResult(Me, New ZoomTestEventArgs(result))
    End Sub
    Protected Sub OnGetStatusResult(typ As ZoomStatusType, status As Int32)
        RaiseEvent GetStatusResult(Me, New ZoomStatusEventArgs(typ, status))
    End Sub
    Protected Sub OnLanguageAvailable(iID As Int32, szName As String)
        RaiseEvent LanguageAvailable(Me, New ZoomLanguageEventArgs(iID, szName))
    End Sub
    Protected Sub OnGenericEventReceived(szName As String, uID As UInteger, iStatus As Int32)
        RaiseEvent GenericEventReceived(Me, New ZoomGenericEventArgs(uID, szName, iStatus))
    End Sub
#End Region '' CUSTOM EVENTS

#Region "Zoom SPECIFIC EVENTS"
    '' common status events coming from Zoom
    Protected Sub OnNoticeReceived(typ As ZoomNoticeType, message As String)
        RaiseEvent NoticeReceived(Me, New ZoomNoticeEventArgs(typ, message))
    End Sub
    Protected Sub OnException(ex As ZoomException)
        RaiseEvent InstanceException(Me, New ZoomExceptionEventArgs(ex))
    End Sub
    Protected Sub OnAudioReceived(e As ZoomAudioEventArgs)
        RaiseEvent AudioReceived(Me, e)
    End Sub
    Protected Sub OnVideoReceived(e As ZoomVideoEventArgs)
        RaiseEvent VideoReceived(Me, e)
    End Sub
    ''' <summary>
    ''' Looks up by unique ID first and then by numeric ID, so a user returning with a new numeric
    ''' ID but the same unique ID reuses its entry. Example: entry (12, left) receives join (15,
    ''' same unique ID); it is found, fields differ, it is updated, rej becomes True, and UserJoined
    ''' reports a rejoin.
    ''' </summary>
    Protected Sub OnUserJoined(u As UInteger, szUniqueID As String, szUserName As String, szAvatar As String)
        Dim participant As ZoomParticipant = GetParticipantByUniqueID(szUniqueID)
        If (participant Is Nothing) Then
            participant = GetParticipantByID(u)
        End If
        ' Stays False for a participant seen for the first time.
        Dim rej As Boolean = False
        If (participant Is Nothing) Then
            ' The add happens under the lock; Join and the self mark follow after the lock is
            ' released.
            participant = New ZoomParticipant(u, szUniqueID, szUserName, szAvatar)
            SyncLock m_Participants
                m_Participants.Add(participant)
            End SyncLock
            participant.Join()
            ' Handles a self notice that came before this join, since UpdateParticipantsSelfId
            ' found no entry for the user at that time.
            If (m_SelfUserID = u) Then
                participant.SetSelf()
            End If
            RaiseEvent UserJoined(Me, New ZoomUserEventArgs(u, szUniqueID, szUserName, szAvatar, rej))
        Else
            ' When every stored field already matches and the user is still present, nothing is
            ' updated and UserJoined is not raised, so a repeated join notice is dropped.
            If (((participant.UserID <> u) Or (participant.UserName <> szUserName) Or (participant.Avatar <> szAvatar) Or (participant.UniqueID <> szUniqueID) Or (Not participant.Joined))) Then
                participant.Update(u, szUniqueID, szUserName, szAvatar)
                ' Joined is read here, before Join() below, so that a participant who had left is
                ' reported as rejoining.
                If (Not participant.Joined) Then '' Rejoining user that already left
                    rej = True '' rejoining user
                End If
                participant.Join()
                ' The self mark is set again or cleared because the numeric ID may have changed
                ' during Update.
                If (m_SelfUserID = u) Then
                    participant.SetSelf()
                Else
                    participant.ResetSelf()
                End If
                RaiseEvent UserJoined(Me, New ZoomUserEventArgs(u, szUniqueID, szUserName, szAvatar, rej))
            End If
        End If
    End Sub
    ''' <summary>
    ''' Matches by numeric ID only, and repeated leave notices do nothing because Joined is already
    ''' False. The entry stays in the list, and its sharing state is cleared without raising
    ''' SharingStopped.
    ''' </summary>
    Protected Sub OnUserLeft(u As UInteger)
        Dim participant As ZoomParticipant = GetParticipantByID(u)
        If ((participant IsNot Nothing) AndAlso (participant.Joined)) Then
            participant.Leave()
            participant.StopSharing()
            RaiseEvent UserLeft(Me, New ZoomMeetingEventArgs(u))
        End If
    End Sub
    Protected Sub OnMeetingStarted()
        ' Read through InMeeting; cleared again by OnMeetingEnded and OnMeetingFailed.
        m_InMeeting = True
        RaiseEvent MeetingStarted(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnMeetingEnded()
        m_InMeeting = False
        RaiseEvent MeetingEnded(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnMeetingFailed(err As Int32)
        ' A failed meeting also clears the flag, so InMeeting is False after either ending.
        m_InMeeting = False
        RaiseEvent MeetingFailed(Me, New ZoomErrorEventArgs(err))
    End Sub
    ''' <summary>
    ''' The field is Protected and could be set to Nothing by a derived class, hence the check.
    ''' Handlers run while the lock is held: SyncLock lets the same thread re-enter it, but other
    ''' threads that touch the list wait until the handlers return.
    ''' </summary>
    Protected Sub OnParticipantsReset()
        If (m_Participants IsNot Nothing) Then
            SyncLock m_Participants
                m_Participants.Clear()
                RaiseEvent ParticipantsReset(Me, EventArgs.Empty)
            End SyncLock
        End If
    End Sub
    '' Special events
    Protected Sub OnRecordingStarted()
        m_Recording = True
        RaiseEvent RecordingStarted(Me, EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Clears both recording flags on every entry, including participants who already left, and
    ''' raises the event while still holding the lock.
    ''' </summary>
    Protected Sub OnRecordingStopped()
        If (m_Participants IsNot Nothing) Then
            SyncLock m_Participants
                m_Recording = False
                For Each p As ZoomParticipant In m_Participants
                    p.RecordingShare = False
                    p.RecordingVideo = False
                Next
                RaiseEvent RecordingStopped(Me, EventArgs.Empty)
            End SyncLock
        End If
    End Sub
    '' Control events
    Protected Sub OnMeetingInfo(pass As String, url As String)
        RaiseEvent MeetingInfo(Me, New ZoomMeetingInfoEventArgs(pass, url))
    End Sub
    Protected Sub OnRecordingRejected()
        RaiseEvent RecordingRejected(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnRecordingReady()
        RaiseEvent RecordingReady(Me, EventArgs.Empty)
    End Sub
    '' These methods are overridden instance classes that set different resolutions based on instance restrictions (e.g. size of screen area available)
    Public Overridable Sub SubscribeVideo(uId As UInteger, resolution As ZoomResolution, typ As ZoomDataType)
        Dim p As ZoomParticipant = GetParticipantByID(uId)
        If (p IsNot Nothing) Then
            If (typ = ZoomDataType.Share) Then
                p.RecordingShare = True
            Else
                '' resolution is already set before initializetion of instance
                p.RecordingVideo = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors SubscribeVideo: clears the Share flag for Share and the video flag for every other
    ''' type.
    ''' </summary>
    Public Overridable Sub UnsubscribeVideo(uID As UInteger, typ As ZoomDataType)
        Dim p As ZoomParticipant = GetParticipantByID(uID)
        If (p IsNot Nothing) Then
            If (typ = ZoomDataType.Share) Then
                p.RecordingShare = False
            Else
                p.RecordingVideo = False
            End If
        End If
    End Sub
    Protected Sub OnVideoSourceInitialized(suggestWidth As UInteger, suggestHeight As UInteger)
        ' Carries only the suggested size, with no data pointer and zero for the other values;
        ' CInt throws OverflowException for a size above Integer.MaxValue.
        RaiseEvent VideoSourceInitialized(Me, New ZoomVideoEventArgs(0, IntPtr.Zero, 0, ZoomDataType.Video, CInt(suggestWidth), CInt(suggestHeight), 0))
    End Sub
    Protected Sub OnVideoSourceStarted()
        ' Only the base class sets these source flags; derived classes may read them.
        m_VideoStarted = True
        RaiseEvent VideoSourceStarted(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnVideoSourceStopped()
        m_VideoStarted = False
        RaiseEvent VideoSourceStopped(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnAudioSourceStarted()
        m_AudioStarted = True
        RaiseEvent AudioSourceStarted(Me, EventArgs.Empty)
    End Sub
    Protected Sub OnAudioSourceStopped()
        m_AudioStarted = False
        RaiseEvent AudioSourceStopped(Me, EventArgs.Empty)
    End Sub
    '' Data and message received events
    Protected Sub OnChatReceived(uID As UInteger, message As String)
        RaiseEvent ChatReceived(Me, New ZoomChatEventArgs(uID, message))
    End Sub
    Protected Sub OnQuestionReceived(sender As String, question As String)
        ' A question arrives with an empty answer string, and AnswerReceived later carries both
        ' the question and its answer.
        RaiseEvent QuestionReceived(Me, New ZoomQAEventArgs(sender, question, ""))
    End Sub
    Protected Sub OnAnswerReceived(sender As String, question As String, answer As String)
        RaiseEvent AnswerReceived(Me, New ZoomQAEventArgs(sender, question, answer))
    End Sub
    '' Special Zoom events
    Protected Sub OnAllLowerHand()
        ' Each call goes through OnUserLowerHand, which finds the participant again under the same
        ' reentrant lock, so only raised hands are lowered and produce UserLowerHand events, all
        ' while the lock is held.
        If (m_Participants IsNot Nothing) Then
            SyncLock m_Participants
                For Each p As ZoomParticipant In m_Participants
                    OnUserLowerHand(p.UserID)
                Next
            End SyncLock
        End If
    End Sub
    ''' <summary>
    ''' A repeated raise notice is dropped because the hand is already up, so handlers see one event
    ''' per change.
    ''' </summary>
    Protected Sub OnUserRaiseHand(uID As UInteger)
        Dim p As ZoomParticipant = GetParticipantByID(uID)
        If (p IsNot Nothing) AndAlso (p.HandRaised = False) Then
            p.RaiseHand()
            RaiseEvent UserRaiseHand(Me, New ZoomMeetingEventArgs(uID))
        End If
    End Sub
    ''' <summary>
    ''' Raises the event only when the hand was up; unknown IDs and hands already down are ignored.
    ''' </summary>
    Protected Sub OnUserLowerHand(uID As UInteger)
        Dim p As ZoomParticipant = GetParticipantByID(uID)
        If (p IsNot Nothing) AndAlso (p.HandRaised) Then
            p.LowerHand()
            RaiseEvent UserLowerHand(Me, New ZoomMeetingEventArgs(uID))
        End If
    End Sub
    ''' <summary>
    ''' A repeated start notice is ignored, and IDs not in the list produce no event.
    ''' </summary>
    Protected Sub OnSharingStarted(uID As UInteger)
        Dim p As ZoomParticipant = GetParticipantByID(uID)
        If (p IsNot Nothing) AndAlso (p.Sharing = False) Then
            p.StartSharing()
            RaiseEvent SharingStarted(Me, New ZoomMeetingEventArgs(uID))
        End If
    End Sub
    ''' <summary>
    ''' No event if the user is not sharing, which includes a user whose sharing OnUserLeft has
    ''' already cleared.
    ''' </summary>
    Protected Sub OnSharingStopped(uID As UInteger)
        Dim p As ZoomParticipant = GetParticipantByID(uID)
        If (p IsNot Nothing) AndAlso (p.Sharing) Then
            p.StopSharing()
            RaiseEvent SharingStopped(Me, New ZoomMeetingEventArgs(uID))
        End If
    End Sub
#End Region '' Zoom SPECIFIC EVENTS

End Class
