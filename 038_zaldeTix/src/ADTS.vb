''' <summary>
''' Packs and parses the 7-byte ADTS header that precedes each AAC frame, using a small
''' most-significant-bit-first bit cursor for both directions. ADTSWriter maps sample rate and
''' channel count to their header indexes once, in its constructor. WriteHeader then fills the first
''' seven bytes of a caller's buffer for each frame. ADTSReader decodes a 7- or 9-byte header from a
''' byte array or a native pointer into properties, including the payload length with the header
''' size removed. BitWriter keeps its byte and bit position between calls, so every header starts
''' with SetBuffer.
''' </summary>
Public Class ADTSWriter

    ''' <summary>
    ''' Header sampling-frequency index for the rate given to the constructor; for example, 88200
    ''' maps to 1 and 7350 maps to 12.
    ''' </summary>
    Private m_SampleIndex As Integer
    Private m_ChannelIndex As Integer
    Private m_Type As MPEG4AudioObjectType
    Private m_Writer As BitWriter
    Public Sub New(typ As MPEG4AudioObjectType, sampleRate As Integer, channels As Integer)
        ' Only the rates listed below are accepted; any other rate throws.
        Select Case sampleRate

            Case 88200
                m_SampleIndex = 1
            Case 64000
                m_SampleIndex = 2
            Case 48000
                m_SampleIndex = 3

            Case 44100
                m_SampleIndex = 4
            Case 32000
                m_SampleIndex = 5
            Case 24000
                m_SampleIndex = 6
            Case 22050
                m_SampleIndex = 7
            Case 16000
                m_SampleIndex = 8
            Case 12000
                m_SampleIndex = 9
            Case 11025
                m_SampleIndex = 10
            Case 8000
                m_SampleIndex = 11
            Case 7350
                m_SampleIndex = 12
            Case Else
                Throw New VCException("Sample Rate not supported in ADTS.")
        End Select
        ' Counts 1 to 6 are stored as they are, and 8 channels use configuration 7; 0, 7 or more
        ' than 8 channels throw.
        Select Case channels
            Case 1 To 6
                m_ChannelIndex = channels
            Case 8
                m_ChannelIndex = 7

            Case Else
                Throw New VCException("Number of channels not supported in ADTS.")
        End Select
        m_Type = typ
        m_Writer = New BitWriter
    End Sub

    ''' <summary>
    ''' Writes exactly 56 bits (7 bytes) at the start of dst, so dst needs at least 7 elements.
    ''' SetBuffer rewinds the cursor, so each call overwrites offset 0. Because 56 is a multiple of
    ''' 8, Write flushes the final byte itself.
    ''' </summary>
    Public Sub WriteHeader(dst As Byte(), frameLength As Integer)
        m_Writer.SetBuffer(dst, 0, 0)
        With m_Writer
            .Write(12, &HFFF) ' Start of Frame
            .Write(1, 0) ' mpeg version
            .Write(2, 0) ' layer
            .Write(1, 1) ' protection absent
            ' The profile field holds the object type minus one, so a type value of 2 is written
            ' as 1; ADTSReader adds the one back.
            .Write(2, m_Type - 1)
            .Write(4, m_SampleIndex)
            .Write(1, 0) ' private bit
            .Write(3, m_ChannelIndex)
            .Write(1, 0) ' original/copy
            .Write(1, 0) ' home
            .Write(1, 0) ' copyright id bit
            .Write(1, 0) ' copyright id start
            ' The 13-bit length counts the 7 header bytes plus the payload, so a 371-byte frame
            ' writes 378. A total above 8191 loses its high bits to Write's mask.
            .Write(13, frameLength + 7)
            ' In ADTS this 11-bit field is buffer fullness, and all ones signals variable bit
            ' rate.
            .Write(11, &H7FF) ' No idea, taken from gstreamer
            ' The reader adds one to this field, so 0 reads back as Frames = 1.
            .Write(2, 0) ' 1 aac frame
        End With
    End Sub


End Class
Public Class ADTSReader

    Private m_Writer As BitWriter
    Private m_ProtectionAbsent As Boolean
    Private m_Type As MPEG4AudioObjectType
    Private m_SampleRate As Integer
    Private m_Channels As Integer
    Private m_FrameLength As Integer
    Private m_Frames As Integer
    ''' <summary>
    ''' Header size in bytes: 7 without a CRC and 9 with one. It is used to turn the header's total
    ''' length into the payload length.
    ''' </summary>
    Private m_FramesOffset As Integer
    ''' <summary>
    ''' Nine bytes (upper bound 8) hold the longest header, including its 2-byte CRC.
    ''' </summary>
    Private m_Temp(8) As Byte
    Public Sub New()

        m_Writer = New BitWriter

    End Sub


    Public ReadOnly Property Type As MPEG4AudioObjectType
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property SampleRate As Integer
        Get
            Return m_SampleRate
        End Get
    End Property

    Public ReadOnly Property Channels As Integer
        Get
            Return m_Channels
        End Get
    End Property

    Public ReadOnly Property FrameLength As Integer
        Get
            Return m_FrameLength
        End Get
    End Property

    Public ReadOnly Property FramesOffset As Integer
        Get
            Return m_FramesOffset
        End Get
    End Property

    Public ReadOnly Property Frames As Integer
        Get
            Return m_Frames
        End Get
    End Property
    Public Sub ReadHeader(p As IntPtr)
        ' Always copies 9 bytes, even when the header is only 7 bytes, so the pointer must have at
        ' least 9 readable bytes.
        System.Runtime.InteropServices.Marshal.Copy(p, m_Temp, 0, m_Temp.Length)
        ReadHeader(m_Temp)

    End Sub

    ''' <summary>
    ''' Reads the fields in header order without checking the sync word. Values outside the known
    ''' tables become 0 instead of throwing. The cursor and scratch buffer are shared across calls,
    ''' so concurrent calls on one instance interfere.
    ''' </summary>
    Public Sub ReadHeader(buf As Byte())
        m_Writer.SetBuffer(buf, 0, 0)
        With m_Writer
            Dim tmp As Long = .Read(12) ' start of frame
            tmp = .Read(3) ' layer and mpeg version
            tmp = .Read(1) ' protection absent
            ' Any nonzero bit counts as true. A set bit means no CRC follows, giving a 7-byte
            ' header; otherwise the header is 9 bytes.
            If tmp Then
                m_ProtectionAbsent = True
                m_FramesOffset = 7
            Else
                m_ProtectionAbsent = False
                m_FramesOffset = 9
            End If
            tmp = .Read(2)
            m_Type = tmp + 1
            ' Indexes 13 to 15 leave SampleRate at 0.
            tmp = .Read(4)
            Select Case tmp
                Case 0
                    m_SampleRate = 96000
                Case 1
                    m_SampleRate = 88200
                Case 2
                    m_SampleRate = 64000
                Case 3
                    m_SampleRate = 48000
                Case 4
                    m_SampleRate = 44100
                Case 5
                    m_SampleRate = 32000
                Case 6
                    m_SampleRate = 24000
                Case 7
                    m_SampleRate = 22050
                Case 8
                    m_SampleRate = 16000
                Case 9
                    m_SampleRate = 12000
                Case 10
                    m_SampleRate = 11025
                Case 11
                    m_SampleRate = 8000
                Case 12
                    m_SampleRate = 7350
                Case Else
                    m_SampleRate = 0
            End Select

            tmp = .Read(1) ' private

            tmp = .Read(3) ' channel config
            Select Case tmp
                Case 1 To 6
                    m_Channels = tmp
                ' Configuration 7 means 8 channels, matching the writer; 0 and any unlisted value
                ' give 0.
                Case 7
                    m_Channels = 8
                Case Else
                    ' we dont know :/
                    m_Channels = 0
            End Select
            tmp = .Read(4) ' original /home/copyright id bit id start
            tmp = .Read(13) ' frame length
            ' Payload length is the total minus the header, so a field of 384 gives 377 without a
            ' CRC or 375 with one.
            m_FrameLength = tmp - m_FramesOffset
            tmp = .Read(11)
            tmp = .Read(2)
            ' The 2-bit field counts raw data blocks minus one, so Frames ranges from 1 to 4.
            m_Frames = tmp + 1
        End With
    End Sub

End Class


''' <summary>
''' A cursor over a byte array that packs or unpacks values most significant bit first, carrying on
''' across byte boundaries.
''' </summary>
Public Class BitWriter
    ''' <summary>
    ''' Partly filled output byte; it is stored into m_Buffer only once all 8 bits are set.
    ''' </summary>
    Private m_Byte As Byte
    Private m_BitPos As Integer
    Private Const MAX_BITS As Integer = 8
    Private m_Buffer As Byte()
    Private m_BufferPos As Integer

    Public Sub New()

    End Sub
    ''' <summary>
    ''' Rewinds the cursor for both Write and Read. m_Byte is cleared, so with a nonzero bitIndex
    ''' the leading bits of that byte are written as zeros when it is flushed.
    ''' </summary>
    Public Sub SetBuffer(b As Byte(), startIndex As Integer, bitIndex As Integer)
        m_Buffer = b
        m_BufferPos = startIndex
        m_BitPos = bitIndex
        m_Byte = 0
    End Sub
    ''' <summary>
    ''' Emits the low "bits" bits of value, high bit first, and drops any higher bits of value
    ''' through the mask. Example from bit position 0: Write(12, &amp;HFFF) stores &amp;HFF, then
    ''' holds &amp;HF0 in m_Byte at bit position 4.
    ''' </summary>
    Public Sub Write(bits As Integer, value As UInt32)


        Dim i = 0

        While i < bits
            ' Takes as many bits as remain in the value or in the current byte, whichever is
            ' fewer.
            Dim n = Math.Min(bits - i, MAX_BITS - m_BitPos)
            ' Shifts the next n unwritten bits to the bottom and masks them. It then shifts them
            ' up to sit just after the bits already in m_Byte.
            Dim area As Integer = (value >> (bits - n - i))
            area = area And (Math.Pow(2, n) - 1)
            area <<= (MAX_BITS - m_BitPos - n)
            m_Byte = m_Byte Or area
            i += n
            m_BitPos += n
            ' A full byte is stored and the cursor moves on; a partial byte is not written until
            ' later writes complete it.
            If m_BitPos = MAX_BITS Then
                m_Buffer(m_BufferPos) = m_Byte
                m_BufferPos += 1
                m_Byte = 0
                m_BitPos = 0
            End If
        End While

    End Sub

    ''' <summary>
    ''' Returns the next "bits" bits as an unsigned value, high bit first, without changing
    ''' m_Buffer. Example: at bit position 4 of byte &amp;HF1, Read(4) gives 1 and moves to the next
    ''' byte.
    ''' </summary>
    Public Function Read(bits As Integer) As Integer
        Dim ret = 0
        Dim i = 0
        While i < bits

            Dim [rem] As Integer = (MAX_BITS - m_BitPos)

            Dim n = Math.Min(bits - i, [rem])
            Dim the_byte As Integer = m_Buffer(m_BufferPos)
            ' Drops the bits after the wanted ones, masks the chunk to n bits, then shifts it to
            ' its place in the result.
            the_byte = the_byte >> ([rem] - n)
            the_byte = the_byte And (Math.Pow(2, n) - 1)
            the_byte <<= (bits - i - n)
            ret = ret Or the_byte
            i += n
            m_BitPos += n
            If m_BitPos = MAX_BITS Then
                m_BufferPos += 1
                m_BitPos = 0
            End If
        End While
        Return ret
    End Function
End Class
