Public Enum VCLoggingSeverity As Integer
    Info = 0
    Warning = 1
    [Error] = 2
End Enum

''' <summary>
''' These values are passed unchanged to ZoomPlugin_SendChat, so renumbering them changes what
''' the plugin receives.
''' </summary>
Public Enum ZoomChatMessageType As Integer
    SDKChatMessageType_To_None = 0
    SDKChatMessageType_To_All = 1
    SDKChatMessageType_To_All_Panelist = 2
    SDKChatMessageType_To_Individual_Panelist = 3
    SDKChatMessageType_To_Individual = 4
    SDKChatMessageType_To_WaitingRoomUsers = 5
    ''' <summary>
    ''' Chat from the meeting to the host; the host does not read the type.
    ''' </summary>
    Chat = 6
End Enum

''' <summary>
''' The callback casts native Status values directly to this enum, so 0 and 1 must stay as they
''' are.
''' </summary>
Public Enum ZoomDataType As Integer
    Video = 0
    Share = 1
End Enum
