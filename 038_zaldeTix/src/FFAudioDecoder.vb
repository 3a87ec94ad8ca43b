''' <summary>
''' Turns compressed audio packets into interleaved float samples through a native codec instance
''' whose handle the caller supplies. Packets go in through either WriteSamples overload, and
''' ReadSamples then asks the instance for a decoded frame, copies each channel plane into
''' per-channel scratch arrays and interleaves them into a new VCSample. Disposing destroys the
''' native instance once and clears the handle.
''' </summary>
Public Class FFAudioDecoder
    Inherits VCAudioDecoderBase
    Protected m_Instance As IntPtr
    Protected m_Channels As Integer
    Protected m_SampleRate As Integer
    Protected m_SamplesPerChannel As Integer
    ''' <summary>
    ''' One array per channel, each sampleRate long, i.e. one second of audio: 48000 Hz stereo gives
    ''' two arrays of 48000 floats.
    ''' </summary>
    Private m_TempSamples As Single()()

    Public Sub New(ByVal instance As IntPtr, ByVal channels As Integer, ByVal sampleRate As Integer)
        m_Instance = instance
        m_Channels = channels
        m_SampleRate = sampleRate
        m_SamplesPerChannel = CInt(sampleRate / 10)
        ReDim m_TempSamples(channels - 1)
        For i As Integer = 0 To channels - 1
            ReDim m_TempSamples(i)(sampleRate - 1)
        Next
    End Sub

    Public Overrides Function WriteSamples(ByVal d As VCData) As Boolean
        ' The timestamp is passed as both PTS and DTS, and only a native result of zero counts as
        ' success.
        If vMixCodecLibrary.FF_WritePacket(m_Instance, vMixCodecLibrary.FFStreamType.Audio, d.Data, d.DataOffset, d.DataLength, d.Timestamp, d.Timestamp) = 0 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function WriteSamples(ByVal p As IntPtr, ByVal offset As Integer, ByVal len As Integer, ByVal pts As Long) As Boolean
        If vMixCodecLibrary.FF_WritePacket(m_Instance, vMixCodecLibrary.FFStreamType.Audio, p, offset, len, pts, pts) = 0 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function ReadSamples() As VCSample
        Dim f As New vMixCodecLibrary.FFFrame(vMixCodecLibrary.FFFrame.ARRAY_LENGTH)
        ' The frame is used only if decoding returned zero and FrameFitsBuffers accepts it;
        ' otherwise Nothing is returned.
        If vMixCodecLibrary.FF_DecodeFrame(m_Instance, vMixCodecLibrary.FFStreamType.Audio, f) = 0 AndAlso FrameFitsBuffers(f) Then
            Dim sample As New VCSample(f.NumSamples, f.SampleRate, f.Channels, f.PTS)
            For i As Integer = 0 To sample.Channels - 1
                ' Each plane is copied as 32-bit floats, so decoded frames are read as planar
                ' float data.
                Runtime.InteropServices.Marshal.Copy(f.Data(i), m_TempSamples(i), 0, sample.SamplesPerChannel)
            Next
            VCUtils.ConvertToInterleaved(m_TempSamples, sample.Samples, sample.SamplesPerChannel, sample.Channels)
            vMixCodecLibrary.FF_ReturnFrame(m_Instance, f)
            Return sample
        End If

        ' The frame goes back to the native side on both paths, even when decoding failed.
        vMixCodecLibrary.FF_ReturnFrame(m_Instance, f)
        Return Nothing
    End Function

    Private Function FrameFitsBuffers(ByRef f As vMixCodecLibrary.FFFrame) As Boolean
        If f.Data Is Nothing OrElse f.Channels < 0 OrElse f.NumSamples < 0 Then Return False
        If f.Channels > m_TempSamples.Length OrElse f.Channels > f.Data.Length Then Return False
        For i As Integer = 0 To f.Channels - 1
            ' Frames longer than the scratch arrays, e.g. 48001 samples at 48000 Hz, are rejected
            ' rather than overrunning them.
            If f.Data(i) = IntPtr.Zero OrElse f.NumSamples > m_TempSamples(i).Length Then Return False
        Next
        Return True
    End Function

    Protected Overrides Sub DisposeInternal()
        If m_Instance <> IntPtr.Zero Then
            vMixCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

End Class
