Imports zaldeTix.MediaFoundation

''' <summary>
''' Encodes NV12 frames into the given subtype through a Media Foundation transform. Initialize
''' must run once before GetFrame, WriteFrame or ReadFrame.
''' </summary>
Public Class MFEncoder
    Inherits VCVideoEncoderBase

    Private m_Codec As MFCodec
    Private m_Type As Guid
    Private m_Device As VCDevice

    ''' <summary>
    ''' A Nothing device limits the search to software encoders.
    ''' </summary>
    Public Sub New(typ As Guid, dev As VCDevice)
        m_Type = typ
        m_Device = dev
    End Sub

    ''' <summary>
    ''' The output type goes first, because the codec sizes its input frames from it. FrameRate is
    ''' the frame interval in 100-ns units, KeyFrameInterval the GOP length in frames and a Profile
    ''' of 0 leaves the encoder's default.
    ''' </summary>
    Public Overrides Sub Initialize(v As VCVideoProfile)
        If m_Codec IsNot Nothing Then
            Throw New VCException("Profile already configured.")
        End If
        m_Codec = New MFCodec(MFMediaType.Video, m_Type, m_Device, False, VCUtils.GetDefaultLength(v.Size, VCVideoFormat.NV12))

        Dim ot = MFCodec.CreateType(MFMediaType.Video, m_Type)
        SetVideoAttributes(ot, v)
        ot.SetUINT32(MFAttributesClsid.MF_MT_AVG_BITRATE, v.BitRate)
        If v.Profile > 0 Then
            ot.SetUINT32(MFAttributesClsid.MF_MT_MPEG2_PROFILE, v.Profile)
        End If
        m_Codec.SetOutputType(ot)
        m_Codec.SetCodecAPIPropertyUINT32(MFCodec.CODECAPI_AVEncMPVGOPSize, v.KeyFrameInterval)

        Dim it = MFCodec.CreateType(MFMediaType.Video, MFMediaType.NV12)
        SetVideoAttributes(it, v)
        m_Codec.SetInputType(it)
    End Sub

    ''' <summary>
    ''' Progressive (MFVideoInterlace_Progressive, 2) with square pixels.
    ''' </summary>
    Private Shared Sub SetVideoAttributes(t As IMFMediaType, v As VCVideoProfile)
        MFHelper.SetFrameSize(t, v.Size.Width, v.Size.Height)
        MFHelper.SetFrameRate(t, v.FrameRate)
        MFHelper.SetPAR(t, 1, 1)
        t.SetUINT32(MFAttributesClsid.MF_MT_INTERLACE_MODE, 2)
    End Sub

    ''' <summary>
    ''' Returns Nothing while every input frame is still with the encoder.
    ''' </summary>
    Public Overrides Function GetFrame() As VCFrame
        Return m_Codec.Frames.GetFrame
    End Function

    Public Overrides Function WriteFrame(f As VCFrame) As Boolean
        Return m_Codec.WriteFrame(f)
    End Function

    Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
        Return m_Codec.ReadFrame(f)
    End Function

    Public Overrides Sub ForceKeyFrame()
        m_Codec.ForceKeyFrame()
    End Sub

    Protected Overrides Sub DisposeInternal()
        If m_Codec IsNot Nothing Then
            m_Codec.Dispose()
            m_Codec = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
