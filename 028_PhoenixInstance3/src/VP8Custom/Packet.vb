' Reads and writes the VP8 RTP payload descriptor that precedes VP8 data in an RTP packet, working
' directly on the wrapped DataBuffer. Byte 0 holds the fixed flags. When its X bit is set, byte 1
' says which optional fields follow, and each field's byte offset is found by adding up the
' optional fields before it. Wrap parses an incoming buffer and exposes the bytes after the
' descriptor as Payload, which the Accumulator turns into fragments; the constructors build a
' packet with only the one-byte fixed header.
Imports Microsoft.VisualBasic
Imports System.Linq
Imports VALMEBEX.IceLink

Namespace VP8Custom
    ''' <summary>
    ''' Represents a VP8 packet.
    ''' </summary>
    Friend Class Packet
        'Fixed Packet Headers

#Region "Properties"

        ''' <summary>
        ''' X bit, at bit position 0 of byte 0; every optional field below reads as absent when it
        ''' is clear.
        ''' </summary>
        Public Property ExtendedControlBitsPresent() As Boolean
            Get
                Return Buffer.Read1(0, 0)
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 0, 0)
            End Set
        End Property

        ''' <summary>
        ''' N bit, at position 2 of byte 0; position 1 is not used by any property here.
        ''' </summary>
        Public Property NonReferenceFrame() As Boolean
            Get
                Return Buffer.Read1(0, 2)
            End Get
            Set(value As Boolean)
                Buffer.Write1(value, 0, 2)
            End Set
        End Property

        ''' <summary>
        ''' S bit, at position 3 of byte 0; the Accumulator uses it as a fragment's First flag.
        ''' </summary>
        Public Property StartOfPartition() As Boolean
            Get
                Return Buffer.Read1(0, 3)
            End Get
            Set(value As Boolean)
                Buffer.Write1(value, 0, 3)
            End Set
        End Property

        ''' <summary>
        ''' Three-bit partition index starting at position 5 of byte 0, so its values run from 0 to
        ''' 7.
        ''' </summary>
        Public Property PartitionIndex() As Byte
            Get
                Return CByte(Buffer.Read3(0, 5))
            End Get
            Set(value As Byte)
                Buffer.Write3(value, 0, 5)
            End Set
        End Property

        'Extended Control Bits Header

        Public Property PictureIndexPresent() As Boolean
            Get
                ' I, L, T and K sit at positions 0 to 3 of byte 1; each getter checks X first, so
                ' byte 1 is only consulted when it is part of the descriptor.
                If Not ExtendedControlBitsPresent OrElse Not Buffer.Read1(1, 0) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 1, 0)
            End Set
        End Property

        Public Property TemporalLevelZeroIndexPresent() As Boolean
            Get
                If Not ExtendedControlBitsPresent OrElse Not Buffer.Read1(1, 1) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 1, 1)
            End Set
        End Property

        Public Property TemporalLayerIndexPresent() As Boolean
            Get
                If Not ExtendedControlBitsPresent OrElse Not Buffer.Read1(1, 2) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 1, 2)
            End Set
        End Property

        Public Property KeyIndexPresent() As Boolean
            Get
                If Not ExtendedControlBitsPresent OrElse Not Buffer.Read1(1, 3) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 1, 3)
            End Set
        End Property

        'Extended Control Bits and Optional 1 or 2 Bytes

        Public Property PictureIndexExtensionPresent() As Boolean
            Get
                ' The M bit, at position 0 of byte 2, only counts when a picture ID is present; it
                ' widens the ID from one byte to two.
                If Not PictureIndexPresent OrElse Not Buffer.Read1(2, 0) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Buffer.Write1(value, 2, 0)
            End Set
        End Property

        Public Property PictureIndex() As Short
            Get
                If PictureIndexPresent Then
                    ' With M set, the two bytes at offset 2 are read and masked with 32767 to drop
                    ' the M bit, so 0x8123 gives 0x0123 = 291; otherwise the 7 bits after M are
                    ' read.
                    Return CShort(If(PictureIndexExtensionPresent, (Buffer.Read16(2) And 32767), Buffer.Read7(2, 1)))
                End If
                Return CShort(0)
            End Get
            Private Set(value As Short)
                ' The setter relies on the M bit already in the buffer to choose the width; for
                ' the 15-bit form it forces big-endian order and ORs in 0x8000 so that M stays
                ' set.
                If PictureIndexExtensionPresent Then
                    Buffer.LittleEndian = False
                    Buffer.Write16(CShort(value Or &H8000S), 2)
                Else
                    Buffer.Write7(value, 2, 1)
                End If
            End Set
        End Property

        'Extended Control Bits and Optional 1 Byte

        Public Property TemporalLevelZeroIndex() As Byte
            Get
                ' The index follows the picture ID, which takes one or two bytes when present.
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0)
                Return CByte(If(TemporalLevelZeroIndexPresent, Buffer.Read8(byteIndex), 0))
            End Get
            Private Set(value As Byte)
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0)
                Buffer.Write8(value, byteIndex)
            End Set
        End Property

        Public Property TemporalLayerIndex() As Byte
            Get
                ' This byte follows the temporal-level-zero byte when that one is present, and the
                ' 2-bit layer index occupies its first two bits.
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                Return CByte(If(TemporalLayerIndexPresent, Buffer.Read2(byteIndex, 0), 0))
            End Get
            Private Set(value As Byte)
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                Buffer.Write2(value, byteIndex, 0)
            End Set
        End Property

        Public Property LayerSync() As Boolean
            Get
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                ' The Y flag is bit position 2 of the same byte as the temporal layer index, and
                ' it is read only when T is set.
                If Not TemporalLayerIndexPresent OrElse Not Buffer.Read1(byteIndex, 2) Then
                    Return False
                End If
                Return True
            End Get
            Private Set(value As Boolean)
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                Buffer.Write1(value, byteIndex, 2)
            End Set
        End Property

        Public Property KeyIndex() As Byte
            Get
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                ' The key index shares that byte, taking 5 bits from position 3, and reads as 0
                ' when K is clear.
                Return CByte(If(KeyIndexPresent, Buffer.Read5(byteIndex, 3), 0))
            End Get
            Private Set(value As Byte)
                Dim byteIndex As Integer = 2 + If(PictureIndexPresent, 1, 0) + If(PictureIndexExtensionPresent, 1, 0) + If(TemporalLevelZeroIndexPresent, 1, 0)
                Buffer.Write5(value, byteIndex, 3)
            End Set
        End Property

#End Region

        ''' <summary>
        ''' Gets the data buffer.
        ''' </summary>
        Public Property Buffer() As DataBuffer
            Get
                Return m_Buffer
            End Get
            Set(value As DataBuffer)
                m_Buffer = value
            End Set
        End Property
        Private m_Buffer As DataBuffer

#Region "Headers"

        ''' <summary>
        ''' Gets the length of the fixed header.
        ''' </summary>
        Public ReadOnly Property FixedHeaderLength() As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>
        ''' Gets the length of the variable header.
        ''' </summary>
        Public ReadOnly Property VariableHeaderLength() As Integer
            Get
                ' One byte each for the extension flags, the picture ID, its second byte and the
                ' temporal-level-zero index, plus one byte shared by the layer index and key index
                ' when either is present; with X, I, M and T set this gives 4, so HeaderLength is
                ' 5.
                Return (If(ExtendedControlBitsPresent, 1, 0) + (If(PictureIndexPresent, 1, 0)) + (If(PictureIndexExtensionPresent, 1, 0)) + (If(TemporalLevelZeroIndexPresent, 1, 0)) + (If(KeyIndexPresent OrElse TemporalLayerIndexPresent, 1, 0)))
            End Get
        End Property

        ''' <summary>
        ''' Gets the length of the header.
        ''' </summary>
        Public ReadOnly Property HeaderLength() As Integer
            Get
                Return FixedHeaderLength + VariableHeaderLength
            End Get
        End Property

        ''' <summary>
        ''' Gets the header.
        ''' </summary>
        Public ReadOnly Property Header() As DataBuffer
            Get
                Return Buffer.Subset(0, HeaderLength)
            End Get
        End Property

#End Region

#Region "Payload"

        ''' <summary>
        ''' Gets the payload offset.
        ''' </summary>
        Public ReadOnly Property PayloadOffset() As Integer
            Get
                Return HeaderLength
            End Get
        End Property

        ''' <summary>
        ''' Gets the payload length.
        ''' </summary>
        Public ReadOnly Property PayloadLength() As Integer
            Get
                ' Clamped to 0 when the descriptor covers the whole buffer, so a header-only
                ' packet reports no payload.
                If Buffer IsNot Nothing AndAlso (Buffer.Length - HeaderLength) <= 0 Then
                    Return 0
                End If
                Return Buffer.Length - HeaderLength
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the payload.
        ''' </summary>
        Public Property Payload() As DataBuffer
            Get
                ' Returns Nothing rather than an empty buffer; the Accumulator treats a Nothing
                ' payload as a packet to drop.
                If PayloadLength <= 0 Then
                    Return Nothing
                End If
                Return Buffer.Subset(PayloadOffset)
            End Get
            Set(value As DataBuffer)
                ' Three cases: a value longer than the whole buffer replaces it, with the current
                ' header copied in front; a header-only buffer has the value appended; otherwise
                ' the buffer grows if needed and the value is written right after the header.
                If value.Length > Buffer.Length Then
                    Dim headerBuffer = Me.Header
                    Buffer = value.Clone()
                    Buffer.Prepend(headerBuffer)
                ElseIf Buffer.Length = HeaderLength Then
                    Buffer.Append(value)
                Else
                    If HeaderLength + value.Length > Buffer.Length Then
                        Buffer.Resize(HeaderLength + value.Length)
                    End If
                    Buffer.Write(value, HeaderLength)
                End If
            End Set
        End Property

#End Region

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Packet" /> class.
        ''' </summary>
        ''' <param name="payload">The packet data.</param>
        ''' <param name="startOfPartition">Whether or not this fragment is the first (or only) of a partition.</param>
        Public Sub New(payload As DataBuffer, startOfPartition As Boolean)
            ' Only the one-byte fixed header is reserved, so a packet built here has no extended
            ' control bits and its payload starts at offset 1.
            Buffer = DataBuffer.Allocate(payload.Length + FixedHeaderLength)
            Buffer.Write(payload, FixedHeaderLength)
            Me.Payload = Buffer.Subset(FixedHeaderLength)
            Me.StartOfPartition = startOfPartition
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Packet" /> class.
        ''' </summary>
        ''' <param name="payload">The packet data.</param>
        ''' <param name="startOfPartition">Whether or not this fragment is the first (or only) of a partition.</param>
        ''' <param name="nonReferenceFrame">Whether or not this fragment is part of a non-reference frame.</param>
        Public Sub New(payload As DataBuffer, startOfPartition As Boolean, nonReferenceFrame As Boolean)
            Me.New(payload, startOfPartition)
            Me.NonReferenceFrame = nonReferenceFrame
        End Sub

        ''' <summary>
        ''' Initializes a new instance of the <see cref="Packet" /> class.
        ''' </summary>
        ''' <param name="payload">The packet data.</param>
        ''' <param name="startOfPartition">Whether or not this fragment is the first (or only) of a partition.</param>
        ''' <param name="nonReferenceFrame">Whether or not this fragment is part of a non-reference frame.</param>
        ''' <param name="partitionIndex">Partition index.</param>
        Public Sub New(payload As DataBuffer, startOfPartition As Boolean, nonReferenceFrame As Boolean, partitionIndex As Byte)
            Me.New(payload, startOfPartition, nonReferenceFrame)
            Me.PartitionIndex = partitionIndex
        End Sub

#Region "Wrap"

        ''' <summary>
        ''' Parses a data buffer into a packet.
        ''' </summary>
        ''' <param name="packetBuffer">The packet buffer.</param>
        ''' <returns>The packet.</returns>
        Public Shared Function Wrap(packetBuffer As DataBuffer) As Packet
            Try
                Dim currentByte As Integer = 0

                Dim result = New Packet()

                result.Buffer = packetBuffer

                ' Counts descriptor bytes by the same rules as HeaderLength: the fixed byte, then
                ' byte 1 if X is set, then the optional fields it flags.
                currentByte += 1
                If result.ExtendedControlBitsPresent Then
                    currentByte += 1
                    If result.PictureIndexPresent Then
                        If result.PictureIndexExtensionPresent Then
                            currentByte += 2
                        Else
                            currentByte += 1
                        End If
                    End If
                    If result.TemporalLevelZeroIndexPresent Then
                        currentByte += 1
                    End If
                    ' T and K share a single byte, so either flag adds exactly one.
                    If result.TemporalLayerIndexPresent OrElse result.KeyIndexPresent Then
                        currentByte += 1
                    End If
                End If

                If currentByte + 1 > packetBuffer.Length Then
                    Log.[Error]("VP8 packet payload must be at least 1 byte.")
                    Return Nothing
                End If

                ' Since currentByte equals HeaderLength and the slice ends at the buffer's end,
                ' the setter takes its last branch and writes the bytes at the offset they already
                ' occupy, leaving the length unchanged.
                result.Payload = packetBuffer.Subset(currentByte)

                Return result
            Catch ex As Exception
                Log.[Error]("Malformed VP8 packet.", ex)
                Return Nothing
            End Try
        End Function

#End Region
    End Class
End Namespace
