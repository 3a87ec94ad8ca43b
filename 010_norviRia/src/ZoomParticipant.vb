''' <summary>
''' Holds one participant's identity and in-meeting state as plain mutable fields. Paired methods
''' set and clear single flags for joining, hand raising and sharing. Friend members let code in the
''' same assembly mark the local user and replace identity fields, while the recording flags can be
''' set from anywhere. No method checks the current state, so repeated calls are harmless and no
''' order is enforced.
''' </summary>
Public Class ZoomParticipant

    Private m_UniqueID As String
    Private m_UserID As UInteger
    Private m_UserName As String
    ''' <summary>
    ''' Set once in the constructor. Update changes UserName but never this field, so it keeps the
    ''' first name seen.
    ''' </summary>
    Private m_OriginalUserName As String
    ''' <summary>
    ''' False until Join is called, so a newly created participant counts as not joined.
    ''' </summary>
    Private m_Joined As Boolean
    Private m_RecordingVideo As Boolean
    Private m_RecordingShare As Boolean
    ''' <summary>
    ''' Changed only through the Friend methods SetSelf and ResetSelf.
    ''' </summary>
    Private m_Self As Boolean = False
    Private m_Avatar As String = ""
    Private m_HandRaised As Boolean = False
    Private m_Sharing As Boolean = False

    Public Sub New(ByVal uid As UInteger, ByVal uniqueID As String, ByVal name As String, ByVal avatar As String)
        m_UniqueID = uniqueID
        m_UserID = uid
        m_UserName = name
        m_Avatar = avatar
        m_OriginalUserName = name
    End Sub

    Public Sub Join()
        m_Joined = True
    End Sub

    Public Sub Leave()
        m_Joined = False
    End Sub

    Public Sub RaiseHand()
        m_HandRaised = True
    End Sub

    Public Sub LowerHand()
        m_HandRaised = False
    End Sub

    Public Sub StartSharing()
        m_Sharing = True
    End Sub

    Public Sub StopSharing()
        m_Sharing = False
    End Sub

    Public ReadOnly Property HandRaised() As Boolean
        Get
            Return m_HandRaised
        End Get
    End Property

    Public ReadOnly Property Self() As Boolean
        Get
            Return m_Self
        End Get
    End Property

    Public ReadOnly Property Avatar() As String
        Get
            Return m_Avatar
        End Get
    End Property

    Public ReadOnly Property Sharing() As Boolean
        Get
            Return m_Sharing
        End Get
    End Property

    Friend Sub SetSelf()
        m_Self = True
    End Sub

    Friend Sub ResetSelf()
        m_Self = False
    End Sub

    ''' <summary>
    ''' Replaces the id, unique id, name and avatar together. The joined, hand, sharing, self and
    ''' recording flags are left as they were.
    ''' </summary>
    Friend Sub Update(ByVal uid As UInteger, ByVal szUniqueID As String, ByVal uname As String, ByVal avatar As String)
        m_UserID = uid
        m_UniqueID = szUniqueID
        m_UserName = uname
        m_Avatar = avatar
    End Sub

    Public ReadOnly Property UserID() As UInteger
        Get
            Return m_UserID
        End Get
    End Property

    Public ReadOnly Property UserName() As String
        Get
            Return m_UserName
        End Get
    End Property

    Public ReadOnly Property OriginalUserName() As String
        Get
            Return m_OriginalUserName
        End Get
    End Property

    Public ReadOnly Property UniqueID() As String
        Get
            Return m_UniqueID
        End Get
    End Property

    Public ReadOnly Property Joined() As Boolean
        Get
            Return m_Joined
        End Get
    End Property

    ''' <summary>
    ''' These have public setters, unlike the other state, so any caller can toggle them, and
    ''' nothing ties them to Joined.
    ''' </summary>
    Public Property RecordingVideo() As Boolean
        Get
            Return m_RecordingVideo
        End Get
        Set(ByVal value As Boolean)
            m_RecordingVideo = value
        End Set
    End Property

    Public Property RecordingShare() As Boolean
        Get
            Return m_RecordingShare
        End Get
        Set(ByVal value As Boolean)
            m_RecordingShare = value
        End Set
    End Property

End Class
