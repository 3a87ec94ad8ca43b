' Declares the platform-invoke bindings to the native device library, together with the format and
' board enums those calls exchange. Every method is an empty DllImport stub, so calls go straight
' into the native library using default marshalling. Device handles are returned as IntPtr by
' AJACreateDevice and passed back unchanged to every other call until AJADestroyDevice.
Imports System.Runtime.InteropServices

Public Class AJANative
    Public Const AUDIO_SOURCE_EMBEDDED As Integer = 0
    Public Const AUDIO_SOURCE_AES_DIGITAL_IN As Integer = 1
    Public Const AUDIO_SOURCE_ANALOG_IN As Integer = 2
    ''' <summary>
    ''' Values must match the native numbering exactly, because they cross the boundary as raw
    ''' integers in both directions.
    ''' </summary>
    Public Enum NTV2VideoFormat
        NTV2_FORMAT_UNKNOWN = 0
        NTV2_FORMAT_1080i_5000 = 1
        NTV2_FORMAT_1080i_6000 = 3
        NTV2_FORMAT_720p_5994 = 4
        NTV2_FORMAT_720p_6000 = 5
        NTV2_FORMAT_1080psf_2398 = 6
        NTV2_FORMAT_1080psf_2400 = 7
        NTV2_FORMAT_1080p_2398 = 8
        NTV2_FORMAT_1080p_2400 = 9
        NTV2_FORMAT_720p_2500 = 11
        NTV2_FORMAT_1080p_2500_2 = 12
        NTV2_FORMAT_1080p_2997_2 = 13
        NTV2_FORMAT_1080p_3000_2 = 14
        NTV2_FORMAT_720p_2997 = 15
        NTV2_FORMAT_720p_3000 = 16
        NTV2_FORMAT_1080p_2997 = 17
        NTV2_FORMAT_1080p_3000 = 18
        NTV2_FORMAT_1080i_5994 = 19
        NTV2_FORMAT_525_5994 = 20
        NTV2_FORMAT_625_5000 = 21
        NTV2_FORMAT_720p_5000 = 22
        NTV2_FORMAT_1080p_2500 = 23
        NTV2_FORMAT_1080psf_2997_2 = 24
        NTV2_FORMAT_1080psf_3000_2 = 25
        NTV2_FORMAT_525psf_2997 = 26
        NTV2_FORMAT_625psf_2500 = 27
        NTV2_FORMAT_1080p_5000_A = 28
        NTV2_FORMAT_1080p_5994_A = 29
        NTV2_FORMAT_1080p_6000_A = 30
        NTV2_FORMAT_525_2398 = 31
        NTV2_FORMAT_525_2400 = 32
        NTV2_FORMAT_525_5994_Psf = 33
        NTV2_FORMAT_1080p_4795_A = 34
        NTV2_FORMAT_1080psf_5000_2 = 35
        NTV2_FORMAT_1080psf_5994_2 = 36
        NTV2_FORMAT_1080psf_6000_2 = 37
        NTV2_FORMAT_525p_5994 = 38
        NTV2_FORMAT_625p_5000 = 39
        NTV2_FORMAT_720p_2398 = 40
        NTV2_FORMAT_1080p_2398_p = 41
        NTV2_FORMAT_1080p_2400_p = 42
        NTV2_FORMAT_1080psf_2500_2 = 44
        NTV2_FORMAT_1080psf_2997_2_A = 45
        NTV2_FORMAT_1080psf_3000_2_A = 46
        ''' <summary>
        ''' Members without explicit values continue on from 46 in order, so 1080p_5000 is 47, and
        ''' inserting or reordering members here would shift every value after it.
        ''' </summary>
        NTV2_FORMAT_1080p_5000
        NTV2_FORMAT_1080p_5994
        NTV2_FORMAT_1080p_6000
        NTV2_FORMAT_4x1920x1080psf_2500
        NTV2_FORMAT_4x1920x1080psf_2997
        NTV2_FORMAT_4x1920x1080psf_3000
        NTV2_FORMAT_4x1920x1080p_2398
        NTV2_FORMAT_4x1920x1080p_2400
        NTV2_FORMAT_4x1920x1080p_2500
        NTV2_FORMAT_4x1920x1080p_2997
        NTV2_FORMAT_4x1920x1080p_3000
        NTV2_FORMAT_4x1920x1080p_5000
        NTV2_FORMAT_4x1920x1080p_5994
        NTV2_FORMAT_4x1920x1080p_6000
        NTV2_FORMAT_4x2048x1080psf_2500
        NTV2_FORMAT_4x2048x1080psf_2997
        NTV2_FORMAT_4x2048x1080psf_3000
        NTV2_FORMAT_4x2048x1080p_2398
        NTV2_FORMAT_4x2048x1080p_2400
        NTV2_FORMAT_4x2048x1080p_2500
        NTV2_FORMAT_4x2048x1080p_2997
        NTV2_FORMAT_4x2048x1080p_3000
        NTV2_FORMAT_4x2048x1080p_5000
        NTV2_FORMAT_4x2048x1080p_5994
        NTV2_FORMAT_4x2048x1080p_6000
    End Enum

    Public Enum NTV2BoardID
        BOARD_ID_INVALID = 0
        BOARD_ID_KONA3G = 88
        BOARD_ID_KONA3GQUAD = 89
        BOARD_ID_CORVID88 = 90
        BOARD_ID_IO4K = 91
        BOARD_ID_LHI = 92
        BOARD_ID_LHI_DVI = 93
        BOARD_ID_KONA4 = 94
        BOARD_ID_IOXT = 95
        BOARD_ID_IO4KUFC = 96
        BOARD_ID_LHI_T = 97
        ''' <summary>
        ''' Has no explicit value, so it takes 98, one more than the member before it.
        ''' </summary>
        BOARD_ID_KONA4UFC
    End Enum

    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetNumDevices() As Integer

    End Function

    <DllImport("AJANative.dll")> _
    Public Shared Function AJACreateDevice(ByVal index As Integer, ByRef lphDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJADestroyDevice(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetBoardID(ByVal hDevice As IntPtr) As NTV2BoardID

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetVideoFormat(ByVal hDevice As IntPtr, ByVal channelIndex As Integer) As NTV2VideoFormat

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetNumberAudioChannels(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJACanDoMultiFormat(ByVal hDevice As IntPtr) As Boolean

    End Function

    <DllImport("AJANative.dll")> _
    Public Shared Function AJAClearRouting(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetFrameStoreCount(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetOutputCount(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetInputCount(ByVal hDevice As IntPtr) As Integer

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJASetSDIInLevelBtoLevelAConversion(ByVal device As IntPtr, ByVal index As Integer, ByVal state As Boolean) As Boolean

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJASetVideoFormat(ByVal device As IntPtr, ByVal fmt As NTV2VideoFormat, ByVal frameStores As Integer) As Boolean

    End Function
    <DllImport("AJANative.dll")> _
    Public Shared Function AJAGetInputVideoFormat(ByVal hDevice As IntPtr, ByVal channelIndex As Integer, ByVal videoConnectorIndex As Integer, ByVal progressive As Boolean) As NTV2VideoFormat

    End Function

End Class
