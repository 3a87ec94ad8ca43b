Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of the native meeting plugin the node loads: one instance per meeting, with its
''' events delivered through a callback.
''' </summary>
Public Class vMixZoomPluginUnmanaged
    Private Const PLUGIN_DLL As String = "ZoomPlugin.dll"

    Public Enum SDKERR As Integer
        SDKERR_SUCCESS = 0
        SDKERR_NO_IMPL = 1
        SDKERR_WRONG_USAGE = 2
        SDKERR_INVALID_PARAMETER = 3
        SDKERR_MODULE_LOAD_FAILED = 4
        SDKERR_MEMORY_FAILED = 5
        SDKERR_SERVICE_FAILED = 6
        SDKERR_UNINITIALIZE = 7
        SDKERR_UNAUTHENTICATION = 8
        SDKERR_NORECORDINGINPROCESS = 9
        SDKERR_TRANSCODER_NOFOUND = 10
        SDKERR_VIDEO_NOTREADY = 11
        SDKERR_NO_PERMISSION = 12
        SDKERR_UNKNOWN = 13
    End Enum

    Public Enum ZoomInstanceMode As Integer
        ZIM_Join = 0
        ZIM_Start = 1
    End Enum

    Public Enum ZoomRecordingMode As Integer
        Recording = 0
        Streaming = 1
    End Enum

    Public Enum ZoomMeetingStatus As Integer
        MEETING_STATUS_IDLE = 0
        MEETING_STATUS_CONNECTING = 1
        MEETING_STATUS_WAITINGFORHOST = 2
        MEETING_STATUS_INMEETING = 3
        MEETING_STATUS_DISCONNECTING = 4
        MEETING_STATUS_RECONNECTING = 5
        MEETING_STATUS_FAILED = 6
        MEETING_STATUS_ENDED = 7
        MEETING_STATUS_JOIN_BREAKOUT_ROOM = 14
        MEETING_STATUS_LEAVE_BREAKOUT_ROOM = 15
    End Enum

    Public Enum ZoomRecordingStatus As Integer
        Recording_Start = 0
        Recording_Stop = 1
    End Enum

    Public Enum ZoomStreamingStatus As Integer
        LiveStreamStatus_None = 0
        LiveStreamStatus_InProgress = 1
        LiveStreamStatus_Connecting = 2
        LiveStreamStatus_Ended = 5
    End Enum

    Public Enum ZoomCallbackEvent As Integer
        ZCE_RawVideo = 0
        ZCE_RawAudio = 1
        ZCE_RawAudioShared = 2
        ZCE_RawAudioMixed = 3
        ZCE_Notice = 4
        ZCE_LanguageAvailable = 5
        ZCE_AuthResult = 10
        ZCE_MeetingStatus = 11
        ZCE_RecordingReady = 12
        ZCE_ChatMessage = 13
        ZCE_Question = 14
        ZCE_Answer = 15
        ZCE_RecordingRejected = 16
        ZCE_UserJoin = 17
        ZCE_UserLeave = 18
        ZCE_SelfUserId = 19
        ZCE_RecordingStatus = 20
        ZCE_StreamingStatus = 21
        ZCE_MeetingInfo = 22
        ZCE_VideoSourceInit = 23
        ZCE_VideoSourceStart = 24
        ZCE_VideoSourceStop = 25
        ZCE_AudioSourceStart = 26
        ZCE_AudioSourceStop = 27
        ZCE_AllLowerHand = 28
        ZCE_UserRaiseHand = 29
        ZCE_UserLowerHand = 30
        ZCE_MeetingPasswordIncorrect = 31
        ZCE_SharingStarted = 32
        ZCE_SharingStopped = 33
    End Enum

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Public Structure ZoomInstanceProperties
        Public MeetingNumber As ULong
        Public MeetingPassword As String
        Public UserDisplayName As String
        Public JWTToken As String
        Public ZAKToken As String
        Public Mode As ZoomInstanceMode
        Public RecordingMode As ZoomRecordingMode
        Public Callback As IntPtr
    End Structure

    ''' <summary>
    ''' One event from the plugin. The strings are UTF-16 and owned by the plugin.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure ZoomCallbackProperties
        Public [Event] As ZoomCallbackEvent
        Public Result As Integer
        Public Id As UInteger
        Public Status As Integer
        Public Data As IntPtr
        Public DataLen As Integer
        Public WidthSampleRate As Integer
        Public HeightChannels As Integer
        Public Rotation As Integer
        Public Param1 As Integer
        Public String1 As IntPtr
        Public String2 As IntPtr
        Public String3 As IntPtr
    End Structure

    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function ZoomCallback(ByRef props As ZoomCallbackProperties) As Integer

    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Shared Function SetDllDirectory(ByVal lpPathName As String) As Boolean
    End Function

    ''' <summary>
    ''' Lets the plugin find the meeting SDK's own DLLs in sdkPath.
    ''' </summary>
    Public Shared Sub SetSDKPath(ByVal sdkPath As String)
        SetDllDirectory(sdkPath)
    End Sub

    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_Initialize(ByVal flags As Integer) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_Cleanup() As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_CreateInstance(ByRef props As ZoomInstanceProperties, ByRef instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_DestroyInstance(ByVal instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_StartMeeting(ByVal instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_StopMeeting(ByVal instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_StartRawRecording(ByVal instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_StopRawRecording(ByVal instance As IntPtr) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_SubscribeRawVideo(ByVal instance As IntPtr, ByVal userId As UInteger, ByVal resolution As ZoomResolution, ByVal typ As ZoomDataType) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_UnsubscribeRawVideo(ByVal instance As IntPtr, ByVal userId As UInteger, ByVal typ As ZoomDataType) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_SendVideo(ByVal instance As IntPtr, ByVal data As IntPtr, ByVal len As Integer, ByVal width As Integer, ByVal height As Integer, ByVal fmt As ZoomFrameDataFormat) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_SendAudio(ByVal instance As IntPtr, ByVal data As IntPtr, ByVal len As Integer, ByVal sampleRate As Integer, ByVal channels As Integer) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
    Public Shared Function ZoomPlugin_SendChat(ByVal instance As IntPtr, ByVal message As String, ByVal recipient As UInteger, ByVal typ As ZoomChatMessageType) As SDKERR
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_GetNotice(ByVal instance As IntPtr, ByVal typ As ZoomNoticeType) As IntPtr
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_ShowInterface(ByVal instance As IntPtr, ByVal typ As ZoomInterfaceType, ByVal x As Integer, ByVal y As Integer) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_Test(ByVal instance As IntPtr, ByVal param As Integer) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function ZoomPlugin_GetStatus(ByVal instance As IntPtr, ByVal typ As ZoomStatusType) As Integer
    End Function
    <DllImport(PLUGIN_DLL, CallingConvention:=CallingConvention.Cdecl, CharSet:=CharSet.Unicode)>
    Public Shared Function ZoomPlugin_ConfigureSetting(ByVal instance As IntPtr, ByVal typ As ZoomSettingType, ByVal iValue As Integer, ByVal szValue As String) As Integer
    End Function
End Class
