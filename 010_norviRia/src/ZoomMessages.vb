''' <summary>
''' Each member has a fixed number, so renumbering changes what any stored or exchanged integer maps
''' to; an unset field reads 0, which is None.
''' </summary>
Public Enum ZoomNodeMessageType
    None = 0
    ''' <summary>
    ''' Values come in blocks spaced roughly by tens, with gaps between them, so a new member can
    ''' take a free number inside its block; a number already in use, alias targets included, must
    ''' not be reused.
    ''' </summary>
    UserJoin = 11
    UserLeave = 12
    SubscribeUser = 15
    UnsubscribeUser = 16
    SelfUser = 18
    SharedMemoryWriteVideoCreated = 22
    SharedMemoryWriteAudioCreated = 23
    SharedMemoryReadVideoCreated = 24
    SharedMemoryReadAudioCreated = 25
    VideoReceived = 30
    AudioReceived = 31
    ChatReceived = 32
    MeetingStarted = 40
    MeetingEnded = 41
    MeetingFailed = 42
    SendVideo = 50
    SendAudio = 51
    SendChat = 52
    VideoSourceInitialized = 54
    VideoSourceStarted = 55
    AudioSourceStarted = 56
    VideoSourceStopped = 57
    AudioSourceStopped = 58
    Exception = 60
    RecordingStarted = 70
    RecordingStopped = 71
    RecordingRejected = 72
    RecordingReady = 73
    MeetingInfo = 80
    MeetingPasswordIncorrect = 85
    StartRecording = 90
    StopRecording = 91
    StopMeeting = 99
    NoticeReceived = 110
    GetNotice = 111
    ShowInterface = 120
    UserRaiseHand = 130
    UserLowerHand = 131
    SharingStarted = 140
    SharingStopped = 141
    WindowCreated = 150
    WindowDestroyed = 151
    QuestionReceived = 160
    AnswerReceived = 165
    ''' <summary>
    ''' The brackets only escape the identifier; code still refers to it as
    ''' ZoomNodeMessageType.Test, with the value 500.
    ''' </summary>
    [Test] = 500
    TestResult = 510
    ''' <summary>
    ''' These two are declared out of numeric order. 161 and 166 fall between QuestionReceived at
    ''' 160 and AnswerReceived at 165, and VB accepts a duplicate enum value without error, so a
    ''' clash there would go unnoticed.
    ''' </summary>
    GetStatus = 161
    GetStatusResult = 166
    ParticipantsReset = 170
    ConfigureSetting = 175
    GenericEventReceived = 180
    LanguageAvailable = 190
    ''' <summary>
    ''' The node's names for the same messages.
    ''' </summary>
    SubscribeVideo = SubscribeUser
    UnsubscribeVideo = UnsubscribeUser
    SharedMemoryVideoWriteCreate = SharedMemoryWriteVideoCreated
    SharedMemoryAudioWriteCreate = SharedMemoryWriteAudioCreated
    SharedMemoryVideoReadCreate = SharedMemoryReadVideoCreated
    SharedMemoryAudioReadCreate = SharedMemoryReadAudioCreated
    Chat = ChatReceived
    VideoInit = VideoSourceInitialized
    VideoStart = VideoSourceStarted
    AudioStart = AudioSourceStarted
    VideoStop = VideoSourceStopped
    AudioStop = AudioSourceStopped
    QuestionUp = UserRaiseHand
    QuestionDropped = UserLowerHand
    ShareStart = SharingStarted
    ShareStop = SharingStopped
    Question = QuestionReceived
    Answer = AnswerReceived
    GenericEvent = GenericEventReceived
    Language = LanguageAvailable
End Enum
''' <summary>
''' Unknown is 0, so an unset source reads as Unknown; values 1 to 12 run consecutively and then
''' jump to 20 and 21.
''' </summary>
Public Enum ZoomExceptionSource
    Unknown = 0
    Authentication = 1
    StartMeeting = 2
    StopMeeting = 3
    Callback = 4
    StartRecording = 5
    StopRecording = 6
    SendChat = 7
    Initialization = 8
    SubscribeVideo = 9
    UnsubscribeVideo = 10
    SendVideo = 11
    SendAudio = 12
    Pipe = 20
    NodeInit = 21
End Enum
Public Enum ZoomSettingType
    ZST_NONE = 0
    ZST_STEREOAUDIO = 10
    ZST_MICORIGINALINPUT = 12
    ZST_HIGHFIDELITYMUSICMODE = 14
    ZST_DISABLEECHOCANCELLATION = 16
    ZST_MUTEAUDIO = 30
    ZST_LANGUAGE = 40
End Enum
Public Enum ZoomInterfaceType
    ZIT_None = 0
    ZIT_AAN = 1
    ZIT_AAN_Hide = 2
End Enum
Public Enum ZoomNoticeType
    ZNT_None = 0
    ZNT_ChatPrompt = 1
    ZNT_ChatExplained = 2
End Enum
Public Enum ZoomUserRole
    USERROLE_NONE = 0
    USERROLE_HOST = 1
    USERROLE_COHOST = 2
    USERROLE_PANELIST = 3
    USERROLE_BREAKOUTROOM_MODERATOR = 4
    USERROLE_ATTENDEE = 5
End Enum
Public Enum ZoomGenericEvents
    None = 0
    onActiveVideoUserChanged = 1
    onActiveSpeakerVideoUserChanged = 2
End Enum
''' <summary>
''' Limited range is 0, so a frame format left unset reads as limited rather than full.
''' </summary>
Public Enum ZoomFrameDataFormat
    FrameDataFormat_I420_LIMITED = 0
    FrameDataFormat_I420_FULL = 1
End Enum
''' <summary>
''' Values 0 to 4 rise with resolution, so ordering by value orders by size; NoUse sits apart at
''' 100.
''' </summary>
Public Enum ZoomResolution
    ZoomSDKResolution_90P = 0
    ZoomSDKResolution_180P = 1
    ZoomSDKResolution_360P = 2
    ZoomSDKResolution_720P = 3
    ZoomSDKResolution_1080P = 4
    ''' <summary>
    ''' NoUse at 100 compares greater than every real size, so a check such as value &gt;=
    ''' ZoomSDKResolution_720P (3) also passes it unless it is excluded first.
    ''' </summary>
    ZoomSDKResolution_NoUse = 100
End Enum
''' <summary>
''' ZST_Streaming is 0, so an unset value already reads as it.
''' </summary>
Public Enum ZoomStatusType
    ZST_Streaming = 0
End Enum
