''' <summary>
''' Wraps an MFCodec built as a decoder for the given subtype and hardware device, with a
''' 4194304-byte input size. It immediately sets an input type of that subtype at 1280x720 and the
''' given frame rate, using 333667 when the rate is zero or negative. Writes, reads and frame
''' creation pass straight to the codec, and disposal disposes it.
''' </summary>
Public Class MFDecoder
    Inherits VCVideoDecoderBase

    Private m_Codec As MFCodec
    Private m_Type As Guid

    Public Sub New(typ As Guid, hwDevice As VCDevice, defFrameRate As Integer)
        m_Type = typ
        m_Codec = New MFCodec(MediaFoundation.MFMediaType.Video, m_Type, hwDevice, True, 4194304)

        Dim nsize As New VCSize(1280, 720)
        Dim nt = MFCodec.CreateType(MediaFoundation.MFMediaType.Video, m_Type)
        If defFrameRate <= 0 Then
            defFrameRate = 333667
        End If
        MFHelper.SetFrameRate(nt, defFrameRate)
        MFHelper.SetFrameSize(nt, nsize.Width, nsize.Height)
        m_Codec.SetInputType(nt)
    End Sub

    Public Overrides Function WriteFrame(f As VCFrame) As Boolean
        Return m_Codec.WriteFrame(f)
    End Function

    Public Overrides Function ReadFrame(ByRef f As VCFrame) As Boolean
        Return m_Codec.ReadFrame(f)
    End Function

    Public Overrides Function CreateFrame(len As Integer) As VCFrame
        Return m_Codec.CreateFrame(len)
    End Function

    Protected Overrides Sub DisposeInternal()
        If (Not m_Codec Is Nothing) Then
            m_Codec.Dispose()
            m_Codec = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
