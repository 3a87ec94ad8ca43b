' Encodes and decodes VP8 video through VP8Unmanaged, keeping one native encoder handle and one
' decoder handle per instance until DisposeInternal. Decode moves the payload to a zero-based
' buffer when needed and decodes it into an I420 FrameBuffer whose planes point at native memory.
' Any failed decode sets m_NeedKeyFrame. Encode converts a packed UYVY frame into the encoder's
' own I420 image, reconfigures the encoder on size or bitrate changes, and retries once as a key
' frame when a packet is too large. Returned data reuses instance buffers.
Imports System.Drawing
Imports System.Runtime.InteropServices

Partial Public Class VP8Codec
    Inherits WebRTCVideoCodec
    Private m_Encoder As IntPtr = IntPtr.Zero
    Private m_Decoder As IntPtr = IntPtr.Zero
    Private m_Config As VP8Unmanaged.EncoderConfig
    Private m_LosslessCount As Integer = 0
    Private m_LossyCount As Integer = 0
    Private m_Planes(2) As FramePlane
    Private m_TempBuffer(-1) As Byte
    Private Const MAX_FRAME_SIZE As Integer = 153600


    Public Overrides ReadOnly Property Name As String
        Get
            Return VP8Codec.CODEC_NAME
        End Get
    End Property
    Public Const CODEC_NAME As String = "VP8"
    ''' <summary>
    ''' Needs at least six bytes starting at Index.
    ''' </summary>
    Public Shared Function IsKeyFrame(ByVal d As WebRTCData) As Boolean
        Dim b As Byte() = d.Data
        Dim i As Integer = d.Index
        ' Check first byte for keyframe, last bit = 0
        If (b(i + 0) And 1) = 0 Then
            ' Check bytes 3 to 5 for the start code
            If b(i + 3) = &H9D AndAlso b(i + 4) = &H1 AndAlso b(i + 5) = &H2A Then
                Return True
            End If
        End If
        Return False
    End Function
    Private Sub CreateDecoder()


        If (m_Decoder = IntPtr.Zero) Then

            VP8Unmanaged.CreateDecoder(m_Decoder)

        End If
    End Sub
    Public Overrides Function Decode(data As WebRTCData) As FrameBuffer
        CreateDecoder()
        Dim databuffer As Byte() = data.Data
        ' The native decoder reads from the start of the array, so a payload at a nonzero Index is
        ' copied to the front of a reusable buffer that only grows.
        If (data.Index > 0) Then
            If (m_TempBuffer.Length < data.Length) Then
                ReDim m_TempBuffer(data.Length - 1)
            End If
            Buffer.BlockCopy(data.Data, data.Index, m_TempBuffer, 0, data.Length)
            databuffer = m_TempBuffer
        End If


        Dim result As Integer = 0
        Dim img As VP8Unmanaged.vpx_image
        img = New VP8Unmanaged.vpx_image()
        result = VP8Unmanaged.Decode(m_Decoder, databuffer, data.Length, img)
        ' Only a result of 0 produces a picture; every other result returns Nothing and asks for a
        ' key frame.
        If (result = 5) Then
            m_NeedKeyFrame = True
            Return Nothing
        End If
        If (result = 0 Or result = 20) Then

            If (result = 20) Then
                m_NeedKeyFrame = True
                Return Nothing
            End If

            m_NeedKeyFrame = False


            ' The three planes are Y, U and V, in I420 order.
            m_Planes(0) = New FramePlane(img.planes1, img.stride1)
            m_Planes(1) = New FramePlane(img.planes2, img.stride2)
            m_Planes(2) = New FramePlane(img.planes3, img.stride3)

            Return New FrameBuffer(img.d_w, img.d_h, m_Planes, FrameFormat.I420)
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

    Private Sub CreateEncoder(ByVal sz As Size)
        If (m_Encoder = IntPtr.Zero) Then


            ' The encoder is sized from the first frame and uses the current bitrate. The
            ' quantizer, speed and intra-bitrate settings are fixed, and later updates resend them
            ' unchanged.
            m_Config.Width = CUInt(sz.Width)
            m_Config.Height = CUInt(sz.Height)
            m_Config.Bitrate = m_Bitrate
            m_Config.MaxQuantizer = 56
            m_Config.Speed = -6
            m_Config.IntraBitratePercent = 0
            Dim err As Integer = VP8Unmanaged.CreateEncoder(m_Encoder, m_Config)

            If (err <> 0) Then
                Throw New WebRTCException("Could not create VP8 encoder")
            End If
        End If

    End Sub
    ''' <summary>
    ''' A 1 MiB output buffer shared by every WebRTCData this encoder returns.
    ''' </summary>
    Private m_EncodeBuffer(1024 * 1024 - 1) As Byte
    Public Overrides Function Encode(frame As UYVYBuffer) As WebRTCData
        If (frame Is Nothing) Then Return Nothing

        Dim keyFrameFlag As Integer = 0

        If (DoKeyFrame()) Then
            keyFrameFlag = 1
        End If
        Dim pp As IntPtr = IntPtr.Zero
        Dim ppLen As Integer = 0


        CreateEncoder(frame.Size)

        ' Size or bitrate changes reconfigure the existing encoder in place. On the first frame
        ' nothing differs, because CreateEncoder has just copied these values.
        If (m_Config.Width <> frame.Width Or m_Config.Height <> frame.Height Or m_Config.Bitrate <> m_Bitrate) Then

            m_Config.Width = CUInt(frame.Width)
            m_Config.Height = CUInt(frame.Height)
            m_Config.Bitrate = m_Bitrate
            VP8Unmanaged.UpdateEncoder(m_Encoder, m_Config)
        End If

        Dim img As VP8Unmanaged.vpx_image
        img = New VP8Unmanaged.vpx_image()
        VP8Unmanaged.GetImage(m_Encoder, img)

        ' A managed array takes priority over a native pointer; with neither, no conversion is
        ' done before encoding.
        If (frame.Buffer IsNot Nothing) Then
            VP8Unmanaged.UYVYToI420BP(frame.Buffer, frame.Stride, img.planes1, img.stride1, img.planes2, img.stride2, img.planes3, img.stride3, frame.Width, frame.Height)
        ElseIf (frame.NativeBuffer <> IntPtr.Zero) Then
            VP8Unmanaged.UYVYToI420(frame.NativeBuffer, frame.Stride, img.planes1, img.stride1, img.planes2, img.stride2, img.planes3, img.stride3, frame.Width, frame.Height)
        End If

        Dim result As Integer
        ' There are at most two passes. A first packet over MAX_FRAME_SIZE (153600 bytes), such as
        ' one of 200,000 bytes, is discarded and the frame is encoded again with keyFrameFlag set.
        ' The second pass returns its packet whatever its size.
        For loop1 As Integer = 1 To 2
            result = VP8Unmanaged.Encode(m_Encoder, frame.Timestamp, 3000, keyFrameFlag)
            If (result = 0) Then
                Dim act As Int64 = 0
                Dim flags As Long = 0
                result = VP8Unmanaged.GetNextFrame(m_Encoder, pp, ppLen, act, flags)
                If (result = 0) Then
                    If (loop1 = 1 And ppLen > MAX_FRAME_SIZE) Then
                        keyFrameFlag = 1
                    Else
                        ' pp points at native memory from GetNextFrame, so the packet is copied
                        ' into the shared buffer before it is returned.
                        Marshal.Copy(pp, m_EncodeBuffer, 0, ppLen)

                        Dim data As New WebRTCData()
                        data.Data = m_EncodeBuffer
                        data.Index = 0
                        data.Length = ppLen
                        Return data
                    End If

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
    ''' Only the decoder is created up front; the encoder is created later, from the first frame's
    ''' size.
    ''' </summary>
    Public Overrides Sub Initialize(ByVal encode As Boolean)
        If (encode) Then


        Else
            CreateDecoder()

        End If

    End Sub
End Class
