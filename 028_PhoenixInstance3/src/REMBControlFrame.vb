' Reads and writes the fields of an RTCP payload-specific feedback packet that carries a
' receiver-estimated maximum bitrate, on top of the library's feedback frame. The parameterless
' constructor allocates a zeroed 24-byte packet and stamps in the payload length and the "REMB"
' identifier; the other constructor wraps received bytes. The identifier, SSRC count, packed
' bitrate and one SSRC sit at fixed offsets 12, 16, 17 and 20. Bitrate converts between a plain
' integer and the 24-bit exponent-mantissa form held in BR.
Imports System
Imports System.Text
Imports System.Runtime.InteropServices
Imports VALMEBEX.IceLink
Imports FM.ProxyGen
Imports System.Security.Cryptography
Imports System.Linq

''' <summary>
''' A REMB control frame.
''' </summary>
Public Class REMBControlFrame
    Inherits FeedbackControlFrame

#Region "Constants"

    Const PACKET_LENGTH As Integer = 24
    Const PAYLOAD_LENGTH As Integer = 20

    Const REMB_FEEDBACK_TYPE As Integer = 15
    Const REMB_PAYLOAD_TYPE As Integer = 206

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates a REMB control frame from a data buffer.
    ''' </summary>
    ''' <param name="d">The data buffer.</param>
    Public Sub New(d As DataBuffer)
        MyBase.New(REMB_FEEDBACK_TYPE, REMB_PAYLOAD_TYPE, d)
    End Sub

    ''' <summary>
    ''' Creates a REMB control frame.
    ''' </summary>
    Public Sub New()
        MyBase.New(REMB_FEEDBACK_TYPE, REMB_PAYLOAD_TYPE, DataBuffer.Wrap(New Byte(PACKET_LENGTH - 1) {}))
        PayloadLengthWithPadding = PAYLOAD_LENGTH
        Identifier = "REMB"
    End Sub

#End Region

    Public Property Identifier() As String
    Get
        Return System.Text.Encoding.ASCII.GetString(DataBuffer.Data, DataBuffer.Index + 12, 4)
    End Get
    Set(value As String)
        Dim valuebytes() As Byte = System.Text.Encoding.ASCII.GetBytes(value)
        ' Exactly four bytes are copied, so the value must encode to at least four ASCII bytes,
        ' and any extra characters are dropped.
        System.Buffer.BlockCopy(valuebytes, 0, DataBuffer.Data, DataBuffer.Index + 12, 4)
    End Set
    End Property

    Public Property NumSSRC() As Integer
    Get
        Return CType(DataBuffer.Read8(16), Integer)
    End Get
    Set(value As Integer)
        DataBuffer.Write8(value, 16)
    End Set
    End Property

    Public Property BR() As Integer
    Get
        Return CType(DataBuffer.Read24(17), Integer)
    End Get
    Set(value As Integer)
        DataBuffer.Write24(value, 17)
    End Set
    End Property

    Public Property Bitrate() As Integer
    Get
        Dim exp As Integer
        Dim mant As Integer
        Dim brValue As Integer = BR
        mant = (brValue And &H3FFFF)
        ' The top 6 bits of the 24-bit field hold the exponent and the low 18 bits the mantissa;
        ' the result is the mantissa shifted left by the exponent.
        exp = CInt(brValue >> 18)
        Return CInt(mant << exp)
    End Get
    Set(value As Integer)
        Dim exp As Integer = 0
        Dim mant As Integer = value
        ' Halves the mantissa until it fits in 18 bits, dropping low bits. For example, 1,000,001
        ' becomes 250,000 with exponent 2, is stored as 250,000 + 524,288 = 774,288, and reads
        ' back as 1,000,000.
        While (mant > &H3FFFF)
            mant >>= 1
            exp += 1
        End While
        BR = mant + (exp << 18)
    End Set
    End Property

    ''' <summary>
    ''' Gets or sets the SSRC.
    ''' </summary>
    Public Property SSRC() As Long
    Get
        ' Buffers shorter than 24 bytes hold no SSRC entry, so -1 is returned instead of reading
        ' past the end.
        If (DataBuffer.Length >= PACKET_LENGTH) Then
            Return CLng(DataBuffer.Read32(PAYLOAD_LENGTH))
        Else
            Return -1
        End If
    End Get
    Set(value As Long)
        DataBuffer.Write32(value, PAYLOAD_LENGTH)
    End Set
    End Property

#Region "Methods"

    ''' <returns>A string that represents this frame.</returns>
    Public Overrides Function ToString() As String
        Return PayloadType & "," _
            & FeedbackMessageType & "," _
            & PayloadLengthWithPadding & "," _
            & Version & "," _
            & PacketSenderSynchronizationSource & "," _
            & MediaSourceSynchronizationSource & "," _
            & FeedbackControlInformationOffset & "," _
            & Identifier & "," _
            & NumSSRC & "," _
            & Bitrate & "," _
            & SSRC
    End Function

#End Region

End Class
