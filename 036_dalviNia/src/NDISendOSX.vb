''' <summary>
''' Sends NDI video on macOS using the NDI Runtime library.
''' </summary>
Public Class NDISendOSX
    Inherits NDISendBase

#Region "Constants"

    Private Const DLL_PATH As String = "libndi.4.dylib"

#End Region

#Region "Imports"

    Private Declare Function NDIlib_send_create Lib "libndi.4.dylib" (ByRef p_create_settings As NDIlib_send_create_t) As IntPtr
    Private Declare Function NDIlib_send_get_no_connections Lib "libndi.4.dylib" (p_instance As IntPtr, timeout_in_ms As UInt32) As UInt32
    Private Declare Sub NDIlib_send_send_video_v2 Lib "libndi.4.dylib" (p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
    Private Declare Sub NDIlib_send_send_audio_v2 Lib "libndi.4.dylib" (p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
    Private Declare Sub NDIlib_send_destroy Lib "libndi.4.dylib" (p_instance As IntPtr)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Creates a new instance of an NDI Send object.
    ''' </summary>
    ''' <param name="name">the text name of the new NDI sender</param>
    Public Sub New(name As String, frameRate As Single)
        ' The base constructor runs first and keeps the frame rate that GetFrameRate reads below.
        MyBase.New(name, frameRate)

        ' Create an NDI Send Instance
        Dim ndiSend As New NDIlib_send_create_t()
        ' These flags let the NDI library pace audio and video submissions to their rates.
        ndiSend.clock_audio = True
        ndiSend.clock_video = True
        ndiSend.p_ndi_name = CreateUTF8String(name)
        ' The constructor calls the native create directly, while CreateInternal offers the same
        ' call to the base class.
        m_Instance = NDIlib_send_create(ndiSend)

        ' Set Video Formats
        m_Frame.FourCC = 1095911234UI ' BGRA
        ' Fills the frame's rate numerator and denominator by reference from the rate given to the
        ' constructor.
        GetFrameRate(m_Frame.frame_rate_N, m_Frame.frame_rate_D)
        m_Frame.frame_format_type = NDIlib_frame_format_type_e.NDIlib_frame_format_type_progressive

    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' Frames go out as 4-byte BGRA, matching the FourCC set in the constructor, not UYVY.
    ''' </summary>
    Public Overrides Function IsUYVY() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Each Internal override forwards its arguments unchanged to the matching libndi.4.dylib
    ''' export declared above.
    ''' </summary>
    Protected Overrides Function CreateInternal(ByRef p_create_settings As NDIlib_send_create_t) As IntPtr
        Return NDIlib_send_create(p_create_settings)
    End Function

    Protected Overrides Sub DestroyInternal(p_instance As IntPtr)
        NDIlib_send_destroy(p_instance)
    End Sub

    Protected Overrides Function GetNoConnectionsInternal(p_instance As IntPtr, timeout_in_ms As UInteger) As UInteger
        Return NDIlib_send_get_no_connections(p_instance, timeout_in_ms)
    End Function

    Protected Overrides Sub SendAudioInternal(p_instance As IntPtr, ByRef p_audio_data As NDIlib_audio_frame_v2_t)
        NDIlib_send_send_audio_v2(p_instance, p_audio_data)
    End Sub

    Protected Overrides Sub SendVideoInternal(p_instance As IntPtr, ByRef p_video_data As NDIlib_video_frame_v2_t)
        NDIlib_send_send_video_v2(p_instance, p_video_data)
    End Sub

    ''' <summary>
    ''' The sample rate and count are ignored: every call returns the
    ''' NDIlib_send_timecode_synthesize value, so the library supplies the timecode.
    ''' </summary>
    Public Overrides Function GenerateAudioTimestamp(sampleRate As Integer, samples As Integer) As Long
        Return NDIlib_send_timecode_synthesize
    End Function

    Public Overrides Function GenerateVideoTimestamp() As Long
        Return NDIlib_send_timecode_synthesize
    End Function

#End Region

End Class
