' Wraps the native Opus library for audio. The encoder and decoder handles are created on first
' use and freed in DisposeInternal. Encode first applies any queued packet-loss hint, then turns
' interleaved 16-bit PCM bytes into one packet. Decode turns a packet, or Nothing for a lost one,
' into a PCMBuffer sized from the packet time. A bitrate change goes straight to a live encoder;
' otherwise it is held until the encoder is created.
Imports System.Runtime.InteropServices

Public Class OpusCodec
    Inherits WebRTCBase

    Private Const DLL As String = "x64\opus.dll"
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_encoder_create")> _
    Private Shared Function opus_encoder_create(ByVal Fs As Integer, ByVal channels As Integer, ByVal application As Integer, ByRef err As Integer) As IntPtr
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_encoder_destroy")> _
    Private Shared Sub opus_encoder_destroy(ByVal st As IntPtr)
    End Sub
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_decoder_destroy")> _
    Private Shared Sub opus_decoder_destroy(ByVal st As IntPtr)
    End Sub
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_decoder_create")> _
      Private Shared Function opus_decoder_create(ByVal Fs As Integer, ByVal channels As Integer, ByRef err As Integer) As IntPtr
    End Function
    ''' <summary>
    ''' Arrays are passed as native pointers. pcm holds frame_size 16-bit samples per channel, and
    ''' the return value is the packet length in bytes, or a negative Opus error code.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_encode")> _
      Private Shared Function opus_encode(ByVal st As IntPtr, <MarshalAs(UnmanagedType.LPArray)> ByVal pcm As Byte(),
                                                ByVal frame_size As Integer, <MarshalAs(UnmanagedType.LPArray)> ByVal data As Byte(),
                                                ByVal max_data_bytes As Integer) As Integer
    End Function
    ''' <summary>
    ''' The return value is samples per channel decoded, or a negative error code; null data asks
    ''' Opus to conceal a missing packet.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_decode")> _
      Private Shared Function opus_decode(ByVal st As IntPtr, <MarshalAs(UnmanagedType.LPArray)> ByVal data As Byte(),
                                                   ByVal len As Integer, <MarshalAs(UnmanagedType.LPArray)> ByVal pcm As Byte(),
                                                   ByVal frame_size As Integer, ByVal decode_fec As Integer) As Integer
    End Function
    ''' <summary>
    ''' This binding passes the value by value, so it only suits integer set requests.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl, EntryPoint:="opus_encoder_ctl")> _
      Private Shared Function opus_encoder_ctl32(ByVal st As IntPtr, ByVal request As Integer, ByVal value As Integer) As Integer
    End Function

    Private m_Encoder As IntPtr = IntPtr.Zero
    Private m_Decoder As IntPtr = IntPtr.Zero

    ''' <summary>
    ''' Defaults used when the encoder is created; SetBitrate can replace the bitrate.
    ''' </summary>
    Private m_Complexity As Integer = 8
    Private m_Bitrate As Integer = 64000
    Public Const PACKET_TIME As Integer = 20
    'opus_int32 Fs, int channels, int application, int *err
    Private Const OPUS_APPLICATION_VOIP As Integer = 2048
    'opus_encoder_ctl => OPUS_SET_BITRATE(bitrate)
    Private Const OPUS_SET_BITRATE_REQUEST As Integer = 4002
    Private Const OPUS_SET_INBAND_FEC_REQUEST As Integer = 4012
    Private Const OPUS_SET_COMPLEXITY_REQUEST As Integer = 4010
    Private Const OPUS_SET_PACKET_LOSS_PERC_REQUEST As Integer = 4014
    ''' <summary>
    ''' Scratch output for opus_encode, reused on every call; its length is also the max_data_bytes
    ''' limit passed to Opus.
    ''' </summary>
    Private m_TempLength As Integer = 38400
    Private m_TempBuffer(m_TempLength - 1) As Byte

    Private m_ClockRate As Integer
    Private m_Channels As Integer
    Private m_PacketTime As Integer

    ''' <summary>
    ''' clockRate is the sample rate in Hz given to Opus, and packetTime is in milliseconds.
    ''' </summary>
    Public Sub New(ByVal clockRate As Integer, ByVal channels As Integer, ByVal packetTime As Integer)
        m_ClockRate = clockRate
        m_Channels = channels
        m_PacketTime = packetTime

    End Sub

    Public Const CODEC_NAME As String = "opus"

    Public Sub CreateDecoder()
        _CreateDecoder()
    End Sub

    Private Sub _CreateDecoder()
        ' Opus returns a null handle on failure, so Decode then returns Nothing and creation is
        ' tried again on the next call.
        If (m_Decoder = IntPtr.Zero) Then
            Dim err As Integer = 0
            m_Decoder = opus_decoder_create(m_ClockRate, m_Channels, err)
        End If
    End Sub
    Public Function Decode(ByVal encodedFrame As Byte()) As PCMBuffer
        _CreateDecoder()
        If (m_Decoder <> IntPtr.Zero) Then

            ' The buffer holds one packet time of 16-bit samples. For example, 48000 Hz, 2
            ' channels and 20 ms give 3840 bytes, and the frame_size passed is 960 samples per
            ' channel.
            Dim tempBufferSize As Integer = CInt(m_ClockRate * m_Channels * 2 * m_PacketTime / 1000)
            Dim tempBuffer(tempBufferSize - 1) As Byte
            Dim result As Integer = 0
            ' Nothing marks a lost packet, which is decoded with no data and the FEC flag set.
            If (encodedFrame Is Nothing) Then
                result = opus_decode(m_Decoder, Nothing, 0, tempBuffer, CInt(m_ClockRate * m_PacketTime / 1000), 1)
            Else
                result = opus_decode(m_Decoder, encodedFrame, encodedFrame.Length, tempBuffer, CInt(m_ClockRate * m_PacketTime / 1000), 0)
            End If
            If (result < 0) Then
                Return Nothing
            End If
            ' result counts samples per channel, so 960 stereo samples give 3840 bytes; Length can
            ' be smaller than the array.
            tempBufferSize = (result * m_Channels * 2)
            Return New PCMBuffer(tempBuffer, tempBufferSize)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Each handle is zeroed after it is freed, so a second dispose frees nothing twice.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If (m_Encoder <> IntPtr.Zero) Then
            opus_encoder_destroy(m_Encoder)
            m_Encoder = IntPtr.Zero
        End If
        If (m_Decoder <> IntPtr.Zero) Then
            opus_decoder_destroy(m_Decoder)
            m_Decoder = IntPtr.Zero
        End If

    End Sub


    Private Sub _CreateEncoder()
        If (m_Encoder = IntPtr.Zero) Then
            Dim err As Integer = 0
            m_Encoder = opus_encoder_create(m_ClockRate, m_Channels, OPUS_APPLICATION_VOIP, err)

            ' Bitrate, complexity and in-band FEC are set once, at creation; only the bitrate can
            ' change later, through SetBitrate.
            err = opus_encoder_ctl32(m_Encoder, OPUS_SET_BITRATE_REQUEST, m_Bitrate)
            err = opus_encoder_ctl32(m_Encoder, OPUS_SET_COMPLEXITY_REQUEST, m_Complexity)
            'always inband fec
            err = opus_encoder_ctl32(m_Encoder, OPUS_SET_INBAND_FEC_REQUEST, 1)

        End If

    End Sub
    Public Sub CreateEncoder()
        _CreateEncoder()
    End Sub

    Public Function Encode(ByVal pcm As Byte(), ByVal frames As Integer) As Byte()
        _CreateEncoder()
        If (m_Encoder <> IntPtr.Zero) Then


            ' -1 means nothing is queued. The field starts at 0, so the first Encode sends a 0%
            ' loss hint, and each change is sent only once.
            If (m_PendingPacketLossPercent >= 0) Then

                Dim err As Integer = opus_encoder_ctl32(m_Encoder, OPUS_SET_PACKET_LOSS_PERC_REQUEST, m_PendingPacketLossPercent)
                m_PendingPacketLossPercent = -1

            End If

            ' frames is samples per channel. The packet goes into the shared scratch buffer and is
            ' copied into a new array that the caller keeps.
            Dim result As Integer = opus_encode(m_Encoder, pcm, frames, m_TempBuffer, m_TempLength)

            Dim b(result - 1) As Byte
            Buffer.BlockCopy(m_TempBuffer, 0, b, 0, b.Length)

            Return b
        End If
        Return Nothing
    End Function

    Private m_PendingPacketLossPercent As Integer = 0
    Private m_PacketLossPercent As Integer = 0
    ''' <summary>
    ''' Only a changed percentage is queued; the next Encode call passes it to the encoder.
    ''' </summary>
    Public Sub SetPacketLoss(ByVal perc As Integer)
        If (perc <> m_PacketLossPercent) Then
            m_PendingPacketLossPercent = perc
            m_PacketLossPercent = perc
        End If
    End Sub
    ''' <summary>
    ''' Before the encoder exists the value is kept and used when the encoder is created.
    ''' </summary>
    Public Sub SetBitrate(ByVal bitRate As Integer)
        ' Repeating the current rate does nothing, while a live encoder gets a new rate at once.
        If (bitRate <> m_Bitrate) Then
            If (m_Encoder <> IntPtr.Zero) Then
                Dim err As Integer = opus_encoder_ctl32(m_Encoder, OPUS_SET_BITRATE_REQUEST, bitRate)
            End If
            m_Bitrate = bitRate

        End If
    End Sub
End Class

''' <summary>
''' Length is the count of valid bytes, which can be fewer than Data.Length.
''' </summary>
Public Class PCMBuffer

    Public Data As Byte()
    Public Length As Integer

    Public Sub New(ByVal b As Byte(), ByVal len As Integer)
        Data = b
        Length = len

    End Sub
End Class
