' Encodes UYVY frames to VP8 and decodes VP8 data to I420 frames through the native VP8Unmanaged
' layer. The encoder is created on the first Encode at that frame's size and is reconfigured
' whenever the size or bitrate changes. The decoder is created by Initialize(False) or by the
' first Decode. Decode errors set m_NeedKeyFrame, and keyframe requests reach Encode through
' DoKeyFrame. Both directions reuse buffers owned by the codec, so a returned frame or data block
' stays valid only until the next call in the same direction.
Imports System.Runtime.InteropServices
Imports System.Drawing

Public Class VP8Codec
    Inherits WebRTCVideoCodec

    Private m_Encoder As IntPtr
    Private m_Decoder As IntPtr


    Private m_Config As VP8Unmanaged.EncoderConfig

    Private m_LosslessCount As Integer = 0
    Private m_LossyCount As Integer = 0

    ''' <summary>
    ''' Every Decode reuses this array, and each returned FrameBuffer shares it.
    ''' </summary>
    Private m_Planes(2) As FramePlane

    ''' <summary>
    ''' Grows to the largest slice seen so far and is never shrunk.
    ''' </summary>
    Private m_TempBuffer() As Byte = New Byte() {}

    ''' <summary>
    ''' If the first encode attempt produces more bytes than this, the frame is encoded again.
    ''' </summary>
    Private Const MAX_FRAME_SIZE As Integer = 153600

    Public Const CODEC_NAME As String = "VP8"


    ''' <summary>
    ''' Encoded output is copied here and returned without a further copy.
    ''' </summary>
    Private m_EncodeBuffer(1024 * 1024 - 1) As Byte

    Public Overrides ReadOnly Property Name As String
        Get
            Return CODEC_NAME
        End Get
    End Property

    ''' <summary>
    ''' Reads the VP8 frame tag at d.Index: bit 0 of the first byte is 0 for a keyframe, and bytes 3
    ''' to 5 hold the keyframe start code. At least 6 bytes must lie between Index and the end of
    ''' the array.
    ''' </summary>
    Public Shared Function IsKeyFrame(ByVal d As WebRTCData) As Boolean
        Dim b() As Byte = d.Data
        Dim i As Integer = d.Index

        If (b Is Nothing OrElse i < 0 OrElse d.Length < 6 OrElse i > b.Length - 6) Then
            Return False
        End If

        If ((b(i + 0) And 1) = 0) Then
            'This is a keyframe
            If ((b(i + 3) = &H9D) AndAlso (b(i + 4) = &H1) AndAlso (b(i + 5) = &H2A)) Then
                'There is a start prefix
                Return True
            End If
        End If

        Return False
    End Function

    Private Sub CreateDecoder()
        If m_Decoder = IntPtr.Zero Then
            VP8Unmanaged.CreateDecoder(m_Decoder)
        End If
    End Sub
    Public Overrides Function Decode(ByVal data As WebRTCData) As FrameBuffer

        CreateDecoder()

        Dim b() As Byte = data.Data

        ' The native decoder reads from the start of the array, so data at a nonzero index is
        ' first copied to offset 0.
        If (data.Index > 0) Then
            'This is a slice
            If (m_TempBuffer.Length < data.Length) Then
                m_TempBuffer = New Byte(data.Length - 1) {}
            End If

            Buffer.BlockCopy(data.Data, data.Index, m_TempBuffer, 0, data.Length)
            b = m_TempBuffer
        End If

        Dim r As Integer
        Dim image As New VP8Unmanaged.vpx_image
        r = (VP8Unmanaged.Decode(m_Decoder, b, data.Length, image))

        ' Only VPX_CODEC_OK yields a frame; every other result requests a keyframe and returns
        ' Nothing.
        If (r = VP8Unmanaged.vpx_codec_err_t.VPX_CODEC_UNSUP_BITSTREAM) Then
            m_NeedKeyFrame = True
            Return Nothing
        ElseIf (r = VP8Unmanaged.vpx_codec_err_t.VPX_CODEC_OK Or r = VP8Unmanaged.vpx_codec_err_t.VPX_CODEC_CORRUPT_FRAME) Then
            If (r = VP8Unmanaged.vpx_codec_err_t.VPX_CODEC_CORRUPT_FRAME) Then
                m_NeedKeyFrame = True
                Return Nothing
            End If

            m_NeedKeyFrame = False

            ' The planes point into the decoder's own image memory, which the next Decode may
            ' overwrite.
            m_Planes(0) = New FramePlane(image.planes1, image.stride1)
            m_Planes(1) = New FramePlane(image.planes2, image.stride2)
            m_Planes(2) = New FramePlane(image.planes3, image.stride3)

            Return New FrameBuffer(image.d_w, image.d_h, m_Planes, FrameFormat.I420)
        Else
            m_NeedKeyFrame = True
            Return Nothing
        End If
    End Function


    Protected Overrides Sub DisposeInternal()
        If (m_Encoder <> IntPtr.Zero) Then
            VP8Unmanaged.DestroyEncoder(m_Encoder)
            m_Encoder = IntPtr.Zero
        End If
        If (m_Decoder <> IntPtr.Zero) Then
            VP8Unmanaged.DestroyDecoder(m_Decoder)
            m_Decoder = IntPtr.Zero
        End If
    End Sub

    ''' <summary>
    ''' Runs only once; later size and bitrate changes go through UpdateEncoder in Encode.
    ''' </summary>
    Private Sub CreateEncoder(ByVal sz As Size)
        If (m_Encoder = IntPtr.Zero) Then
            m_Config.Width = sz.Width
            m_Config.Height = sz.Height
            m_Config.Bitrate = m_Bitrate
            m_Config.MaxQuantizer = 56
            m_Config.Speed = -6
            m_Config.IntraBitratePercent = 0

            Dim r As Integer = VP8Unmanaged.CreateEncoder(m_Encoder, m_Config)

            If (r <> 0) Then
                Throw New WebRTCException("Could not create VP8 encoder")
            End If
        End If
    End Sub

    Public Overrides Function Encode(ByVal frame As UYVYBuffer) As WebRTCData
        If (frame Is Nothing) Then Return Nothing

        Dim forceFlags As Integer = 0

        ' A forceFlags value of 1 asks the encoder for a keyframe.
        If (DoKeyFrame()) Then
            forceFlags = 1
        End If

        Dim outBuffer As IntPtr = IntPtr.Zero

        Dim outSize As Integer = 0

        CreateEncoder(frame.Size)

        ' m_Bitrate can change between calls, so it is compared with the configured rate on every
        ' frame.
        If ((m_Config.Width <> frame.Width) Or (m_Config.Height <> frame.Height) Or (m_Config.Bitrate <> m_Bitrate)) Then
            m_Config.Width = frame.Width
            m_Config.Height = frame.Height
            m_Config.Bitrate = m_Bitrate

            VP8Unmanaged.UpdateEncoder(m_Encoder, m_Config)
        End If

        Dim image As New VP8Unmanaged.vpx_image

        VP8Unmanaged.GetImage(m_Encoder, image)

        ' A managed buffer takes precedence over a native pointer.
        If (frame.Buffer IsNot Nothing) Then
            VP8Unmanaged.UYVYToI420BP(frame.Buffer, frame.Stride, image.planes1, image.stride1, image.planes2, image.stride2, image.planes3, image.stride3, frame.Width, frame.Height)
        ElseIf (frame.NativeBuffer <> IntPtr.Zero) Then
            VP8Unmanaged.UYVYToI420(frame.NativeBuffer, frame.Stride, image.planes1, image.stride1, image.planes2, image.stride2, image.planes3, image.stride3, frame.Width, frame.Height)
        End If

        Dim r As Integer

        ' Makes at most two attempts. If the first output exceeds MAX_FRAME_SIZE, it is dropped
        ' and the frame is encoded again with forceFlags 1; the second result is returned whatever
        ' its size.
        For i = 1 To 2
            ' The duration is 90000/30 = 3000 RTP units, one frame at 30 fps on the 90 kHz clock
            ' that TimestampRtp uses.
            r = VP8Unmanaged.Encode(m_Encoder, frame.TimestampRtp, 90000 / 30, forceFlags)

            If (r = 0) Then

                Dim referenceTime As Long = 0
                Dim pts As Long = 0
                r = VP8Unmanaged.GetNextFrame(m_Encoder, outBuffer, outSize, referenceTime, pts)
                If (r = 0) Then
                    If (i = 1 And outSize > MAX_FRAME_SIZE) Then
                        forceFlags = 1
                        'Retry one more time
                        Continue For
                    End If

                    Marshal.Copy(outBuffer, m_EncodeBuffer, 0, outSize)

                    Dim d As New WebRTCData
                    ' The returned data points at m_EncodeBuffer, which the next Encode
                    ' overwrites.
                    d.Data = m_EncodeBuffer
                    d.Index = 0
                    d.Length = outSize

                    Return d
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the decoder is created here, because the encoder needs a frame size and is created in
    ''' Encode.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal encode As Boolean)
        If (encode) Then

        Else
            CreateDecoder()
        End If
    End Sub

End Class
