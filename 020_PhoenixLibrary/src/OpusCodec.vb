' Wraps the native Opus library through P/Invoke to encode and decode 16-bit PCM packets of
' m_PacketTime milliseconds. The native encoder and decoder states are created lazily on first
' use, or by CreateEncoder and CreateDecoder, from the rate and channel count given to the
' constructor, and DisposeInternal frees them. Decode runs one frame behind its input so that a
' lost frame can be rebuilt from the forward-error-correction data in the next frame;
' GetDecoderDelayNs reports that one-packet delay. Bitrate and packet-loss settings can change at
' any time and reach the encoder either immediately or on the next Encode.
Imports System.Runtime.InteropServices

Public Class OpusCodec
    Inherits WebRTCBase


    ''' <summary>
    ''' This is a relative path, and the native library must be found there before any call below
    ''' can load.
    ''' </summary>
    Private Const DLL As String = "x64\opus.dll"

    Private m_Encoder As IntPtr = IntPtr.Zero
    Private m_Decoder As IntPtr = IntPtr.Zero

    Private m_Complexity As Integer = 8
    Private m_Bitrate As Integer = 64000

    Public Const PACKET_TIME As Integer = 20

    ''' <summary>
    ''' These are the Opus C API's application and control-request codes, passed to
    ''' opus_encoder_create and opus_encoder_ctl.
    ''' </summary>
    Private Const OPUS_APPLICATION_VOIP As Integer = 2048
    Private Const OPUS_SET_BITRATE_REQUEST As Integer = 4002
    Private Const OPUS_SET_INBAND_FEC_REQUEST As Integer = 4012
    Private Const OPUS_SET_COMPLEXITY_REQUEST As Integer = 4010
    Private Const OPUS_SET_PACKET_LOSS_PERC_REQUEST As Integer = 4014

    ''' <summary>
    ''' 48000 Hz times 2 channels times 2 bytes per sample times 20 ms gives 3840 bytes, which
    ''' serves as the encoder's output limit.
    ''' </summary>
    Private m_TempLength As Integer = 48000 * 2 * 2 * 20 / 1000
    Private m_TempBuffer(m_TempLength - 1) As Byte


    Private m_ClockRate As Integer
    Private m_Channels As Integer
    Private m_PacketTime As Integer


    ''' <summary>
    ''' -1 means nothing is pending; starting at 0 makes the first Encode send a packet loss of 0
    ''' percent.
    ''' </summary>
    Private m_PendingPacketLossPercent As Integer = 0
    Private m_PacketLossPercent As Integer = 0

    Public Const CODEC_NAME As String = "opus"

    <DllImport(DLL, EntryPoint:="opus_encoder_create", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function opus_encoder_create(ByVal Fs As Integer, ByVal channels As Integer, ByVal application As Integer, ByRef err As Integer) As IntPtr
    End Function

    <DllImport(DLL, EntryPoint:="opus_encoder_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub opus_encoder_destroy(ByVal st As IntPtr)
    End Sub


    <DllImport(DLL, EntryPoint:="opus_decoder_destroy", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Sub opus_decoder_destroy(ByVal st As IntPtr)
    End Sub

    <DllImport(DLL, EntryPoint:="opus_decoder_create", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function opus_decoder_create(ByVal Fs As Integer, ByVal channels As Integer, ByRef err As Integer) As IntPtr
    End Function

    <DllImport(DLL, EntryPoint:="opus_encode", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function opus_encode(ByVal st As IntPtr, ByVal pcm As Byte(), ByVal frame_size As Integer, ByVal data() As Byte, ByVal max_data_bytes As Integer) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="opus_decode", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function opus_decode(ByVal st As IntPtr, ByVal data() As Byte, ByVal len As Integer, ByVal pcm As Byte(), ByVal frame_size As Integer, ByVal decode_fec As Integer) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="opus_encoder_ctl", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function opus_encoder_ctl32(ByVal st As IntPtr, ByVal request As Integer, ByVal value As Integer) As Integer
    End Function


    ''' <summary>
    ''' Holds the frame received on the previous Decode call, which is decoded on the next one.
    ''' </summary>
    Private m_NextBuffer() As Byte
    Private m_FrameCount As Long = 0

    Public Sub New(ByVal clockRate As Integer, ByVal channels As Integer, ByVal packetTime As Integer)
        m_ClockRate = clockRate
        m_Channels = channels
        m_PacketTime = packetTime
    End Sub

    Public Sub CreateDecoder()
        _CreateDecoder()
    End Sub

    Private Sub _CreateDecoder()
        If m_Decoder = IntPtr.Zero Then
            Dim c As Integer = 0
            m_Decoder = opus_decoder_create(m_ClockRate, m_Channels, c)
        End If
    End Sub

    ''' <summary>
    ''' Returns one packet in 100-ns ticks: 20 ms gives 200000, matching the single frame that
    ''' Decode holds back.
    ''' </summary>
    Public Function GetDecoderDelayNs() As Long
        Return m_PacketTime * 10000
    End Function

    Public Function Decode(ByVal encodedFrame() As Byte) As PCMBuffer
        _CreateDecoder()

        If m_Decoder <> IntPtr.Zero Then
            Dim nb() As Byte = m_NextBuffer
            m_NextBuffer = encodedFrame

            m_FrameCount += 1

            ' The first frame is only stored, because there is no earlier frame to output yet.
            If (m_FrameCount < 2) Then
                Return Nothing
            End If

            ' This is the output size in bytes, e.g. 48000*2*2*20/1000 = 3840 at 48000 Hz, 2
            ' channels and 20 ms. frame_size below counts samples per channel, which is 960 in
            ' that case.
            Dim l As Integer = m_ClockRate * m_Channels * 2 * m_PacketTime / 1000
            Dim b(l - 1) As Byte
            Dim count As Integer = 0
            ' If the previous frame is missing (Nothing was passed), it is recovered from the
            ' current frame's FEC data with decode_fec 1. If the current frame is also missing,
            ' the null packet makes the decoder conceal the loss.
            If (nb Is Nothing) Then
                If encodedFrame IsNot Nothing Then
                    count = opus_decode(m_Decoder, encodedFrame, encodedFrame.Length, b, m_ClockRate * m_PacketTime / 1000, 1)
                Else
                    count = opus_decode(m_Decoder, Nothing, 0, b, m_ClockRate * m_PacketTime / 1000, 1)
                End If
            Else
                count = opus_decode(m_Decoder, nb, nb.Length, b, m_ClockRate * m_PacketTime / 1000, 0)
            End If
            ' count is samples per channel, so bytes = count * channels * 2, e.g. 960 * 2 * 2 =
            ' 3840.
            If count < 0 Then
                Return Nothing
            End If
            l = count * m_Channels * 2

            Return New PCMBuffer(b, l)
        End If

        Return Nothing
    End Function

    Protected Overrides Sub DisposeInternal()
        ' The handles are zeroed so that a second call does not free them twice.
        If m_Encoder <> IntPtr.Zero Then
            opus_encoder_destroy(m_Encoder)
            m_Encoder = IntPtr.Zero
        End If
        If m_Decoder <> IntPtr.Zero Then
            opus_decoder_destroy(m_Decoder)
            m_Decoder = IntPtr.Zero
        End If
    End Sub


    Private Sub _CreateEncoder()
        If m_Encoder = IntPtr.Zero Then
            Dim c As Integer = 0
            ' Applies the stored bitrate and complexity and turns on in-band FEC, which the
            ' decoder's recovery path depends on.
            m_Encoder = opus_encoder_create(m_ClockRate, m_Channels, OPUS_APPLICATION_VOIP, c)

            c = opus_encoder_ctl32(m_Encoder, OPUS_SET_BITRATE_REQUEST, m_Bitrate)
            c = opus_encoder_ctl32(m_Encoder, OPUS_SET_COMPLEXITY_REQUEST, m_Complexity)
            c = opus_encoder_ctl32(m_Encoder, OPUS_SET_INBAND_FEC_REQUEST, 1)
        End If
    End Sub

    Public Sub CreateEncoder()
        _CreateEncoder()
    End Sub

    ''' <summary>
    ''' pcm holds 16-bit samples and frames counts samples per channel. The encoded bytes are copied
    ''' from the shared temp buffer into a new array of exactly their length.
    ''' </summary>
    Public Function Encode(ByVal pcm() As Byte, ByVal frames As Integer) As Byte()
        _CreateEncoder()

        If m_Encoder <> IntPtr.Zero Then
            ' The packet-loss setting is sent once per change, on the Encode that follows
            ' SetPacketLoss.
            If m_PendingPacketLossPercent >= 0 Then
                Dim c As Integer = opus_encoder_ctl32(m_Encoder, OPUS_SET_PACKET_LOSS_PERC_REQUEST, m_PendingPacketLossPercent)
                m_PendingPacketLossPercent = -1
            End If

            Dim l As Integer = opus_encode(m_Encoder, pcm, frames, m_TempBuffer, m_TempLength)

            Dim b(l - 1) As Byte


            Buffer.BlockCopy(m_TempBuffer, 0, b, 0, b.Length)
            Return b
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Calls that pass the current value do nothing.
    ''' </summary>
    Public Sub SetPacketLoss(ByVal perc As Integer)
        If perc <> m_PacketLossPercent Then
            m_PendingPacketLossPercent = perc
            m_PacketLossPercent = perc
        End If
    End Sub

    Public Sub SetBitrate(ByVal bitRate As Integer)
        ' Before the encoder exists, the new rate is stored and used when the encoder is created.
        If bitRate <> m_Bitrate Then
            ' If the encoder already exists, the new rate is applied at once.
            If m_Encoder <> IntPtr.Zero Then
                Dim r As Integer = opus_encoder_ctl32(m_Encoder, OPUS_SET_BITRATE_REQUEST, bitRate)
            End If
            m_Bitrate = bitRate
        End If
    End Sub

End Class
