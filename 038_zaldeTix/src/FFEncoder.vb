''' <summary>
''' Base video encoder that drives a native FF codec instance through vMixCodecLibrary calls.
''' Initialize must run once first: it creates and configures the instance and a pool of raw frames
''' in the encoder's pixel format. Callers take a frame from GetFrame, fill it, pass it to
''' WriteFrame, and collect encoded packets with ReadFrame. WriteFrame and ReadFrame rescale
''' timestamps in opposite directions. Dispose frees the pool before the instance.
''' </summary>
Public MustInherit Class FFEncoder
    Inherits VCVideoEncoderBase

    Private m_Profile As VCVideoProfile
    Private m_Instance As IntPtr
    Private m_CodecName As String
    Private m_VideoFormat As VCVideoFormat
    Private m_Pool As FFFramePool
    Private m_PoolSize As Integer
    ''' <summary>
    ''' Frames written minus packets read.
    ''' </summary>
    Private m_OutCount As Integer = 0
    Public Sub New(codecName As String, vidFmt As VCVideoFormat, poolSize As Integer)
        m_CodecName = codecName
        m_VideoFormat = vidFmt
        m_PoolSize = poolSize
    End Sub

    Public Overrides Sub Initialize(v As VCVideoProfile)
        If m_Profile IsNot Nothing Then
            Throw New VCException("Profile already configured.")
        End If
        m_Instance = vMixCodecLibrary.FF_CreateInstance()
        If m_Instance = IntPtr.Zero Then
            Throw New VCException("Could not create FF instance.")
        End If
        m_Profile = v
        ' A nonzero return means configuration failed; the instance is destroyed and the code is
        ' put into the message.
        Dim ret = vMixCodecLibrary.FF_SetVideoCodec(m_Instance, m_CodecName, vMixCodecLibrary.GetFFPixelFormat(m_VideoFormat), v.Size.Width, v.Size.Height, v.BitRate, v.Profile, 1, 90000, 0)
        If ret <> 0 Then
            vMixCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            Throw New VCException("Could not configure FF codec: " + CStr(ret))
        End If
        m_Pool = New FFFramePool(v.Size, m_VideoFormat, v.FrameRate, m_PoolSize)
    End Sub
    Public Overrides Function GetFrame() As VCFrame
        Return m_Pool.GetFrame()
    End Function

    Public Overrides Function WriteFrame(f As VCFrame) As Boolean
        ' The frame must be an FFFrame, such as one from GetFrame; any other VCFrame type throws
        ' on this cast.
        Dim ff As FFFrame = f

        Dim pts = ff.Timestamp
        ' Scales the caller's frame by 9/1000 in place, rounding half to even. So 400000 becomes
        ' 3600, and 500 becomes 4 because 4.5 rounds down.
        pts = pts * 9
        pts = Math.Round(pts / 1000)
        ff.Timestamp = pts
        If vMixCodecLibrary.FF_EncodeFrame(m_Instance, vMixCodecLibrary.FFStreamType.Video, ff.NativeFrame) <> 0 Then
            Return False
        End If
        m_OutCount += 1
        Return True
    End Function

    Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
        Dim pkt As New vMixCodecLibrary.FFPacket
        ' A nonzero result means no packet is ready, which is reported as False with f unchanged.
        If vMixCodecLibrary.FF_ReadPacket(m_Instance, vMixCodecLibrary.FFStreamType.Video, pkt) <> 0 Then
            Return False
        End If
        f = New FFPacketFrame(pkt, m_Instance)
        Dim pts = f.Timestamp
        ' Applies the inverse scale of 1000/9, so 3600 returns to 400000. The round trip can lose
        ' time: 500 becomes 4 on write and 444 here.
        pts = pts * 1000
        pts = Math.Round(pts / 9)
        f.Timestamp = pts
        m_OutCount -= 1
        Return True
    End Function

    Protected Overrides Sub DisposeInternal()
        If m_Pool IsNot Nothing Then
            m_Pool.Dispose()
            m_Pool = Nothing
        End If
        If m_Instance <> IntPtr.Zero Then
            vMixCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
