Imports norviRia
Imports Xunit

Public Class ParticipantTests
    ''' <summary>
    ''' Feeds meeting events to the base class as the client and the server do.
    ''' </summary>
    Private Class Instance
        Inherits ZoomInstanceBase
        Public Sub Join(u As UInteger, uniqueId As String, name As String)
            ' The last argument is passed as an empty string.
            OnUserJoined(u, uniqueId, name, "")
        End Sub
        Public Sub Leave(u As UInteger)
            OnUserLeft(u)
        End Sub
        Public Sub Reset()
            OnParticipantsReset()
        End Sub
        Public Overrides Sub SendVideo(p As IntPtr, len As Integer, width As Integer, height As Integer, fmt As ZoomFrameDataFormat)
        End Sub
        Public Overrides Sub SendAudio(p As IntPtr, len As Integer, sampleRate As Integer, channels As Integer)
        End Sub
        Public Overrides Sub SendChat(recipient As UInteger, message As String, typ As ZoomChatMessageType)
        End Sub
        Public Overrides Sub StartRecording()
        End Sub
        Public Overrides Sub StopRecording()
        End Sub
        Public Overrides Sub StopMeeting()
        End Sub
        Public Overrides Sub GetNotice(typ As ZoomNoticeType)
        End Sub
        Public Overrides Sub ShowInterface(typ As ZoomInterfaceType, x As Integer, y As Integer)
        End Sub
        Public Overrides Sub Test(param As Integer)
        End Sub
        Public Overrides Sub GetStatus(typ As ZoomStatusType)
        End Sub
        Public Overrides Sub ConfigureSetting(typ As ZoomSettingType, iValue As Integer, szValue As String)
        End Sub
    End Class

    <Fact>
    Public Sub JoinRejoinLeaveAndReset()
        Dim z As New Instance
        Dim joins As New List(Of ZoomUserEventArgs)
        Dim leaves As Integer = 0
        AddHandler z.UserJoined, Sub(s, e) joins.Add(e)
        AddHandler z.UserLeft, Sub(s, e) leaves += 1

        ' Joining twice with the same numeric and unique id raises UserJoined once, and that first
        ' event is not marked Updated.
        z.Join(5, "abc", "Ann")
        z.Join(5, "abc", "Ann")
        Assert.Single(joins)
        Assert.False(joins(0).Updated)

        ' The same unique id under a new numeric id updates the entry of a user still present.
        z.Join(7, "abc", "Ann")
        ' The new numeric id raises a second event, but the participant list still has one entry,
        ' now found under id 7.
        Assert.Equal(2, joins.Count)
        Assert.False(joins(1).Updated)
        Assert.Single(z.GetParticipants())
        Assert.Equal(7UI, z.GetParticipantByUniqueID("abc").UserID)

        ' Leaving twice, and leaving with an unknown id, raise UserLeft once in all; the entry
        ' stays in the list with Joined False.
        z.Leave(7)
        z.Leave(7)
        z.Leave(99)
        Assert.Equal(1, leaves)
        Assert.False(z.GetParticipantByID(7).Joined)

        ' Reset empties the list, including a participant who is still joined.
        z.Join(8, "def", "Bob")
        z.Reset()
        Assert.Empty(z.GetParticipants())
    End Sub

    <Fact>
    Public Sub LeftUserRejoinsWithSameDetails()
        Dim z As New Instance
        Dim joins As New List(Of ZoomUserEventArgs)
        Dim leaves As Integer = 0
        AddHandler z.UserJoined, Sub(s, e) joins.Add(e)
        AddHandler z.UserLeft, Sub(s, e) leaves += 1

        z.Join(5, "abc", "Ann")
        z.Leave(5)
        ' Here the rejoin comes after a leave, so the event is Updated True; when the user was
        ' still present it was False.
        z.Join(5, "abc", "Ann")
        Assert.Equal(2, joins.Count)
        Assert.True(joins(1).Updated)
        Assert.True(z.GetParticipantByID(5).Joined)
        ' A second leave after the rejoin raises UserLeft again, for two in all.
        z.Leave(5)
        Assert.Equal(2, leaves)
    End Sub
End Class
