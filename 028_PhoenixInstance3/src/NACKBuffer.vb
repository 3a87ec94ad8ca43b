' Puts incoming packets back in order and asks the sender to resend missing ones. Process takes
' one NACKFrame at a time. It returns the frames that can now be delivered in sequence order, or
' Nothing while a packet is held back awaiting retransmissions. Missing numbers go to SendNACKs,
' which groups them into GenericNack entries and sends a single control frame through the
' instance. A per-number timestamp keeps the same number from being requested again too soon. When
' a gap is too large, the buffer gives up, discards held packets and jumps ahead.
Imports VALMEBEX.IceLink

Public Class NACKBuffer

#Region "Fields"

    ''' <summary>
    ''' Window size, set to 100 in the constructor; a gap longer than this abandons retransmission.
    ''' </summary>
    Private m_Count As Int32 = 0
    Private m_Instance As IceLink3Instance
    ''' <summary>
    ''' Next sequence number expected; -1 until the first packet, which becomes the starting point.
    ''' </summary>
    Private m_NextSequenceNumber As Int64 = -1
    Private m_MaxSequenceNumber As Int64 = -1
    ''' <summary>
    ''' Packets held back while earlier numbers are missing, keyed by sequence number.
    ''' </summary>
    Private m_Buffers As New Dictionary(Of Int64, NACKFrame)
    ''' <summary>
    ''' Time of the last request, in ticks, per requested sequence number.
    ''' </summary>
    Private m_RecentNACKS As New Dictionary(Of Int64, Int64)

#End Region

#Region "Constructors"

    Public Sub New(ByVal i As IceLink3Instance)
        m_Count = 100
        m_Instance = i
    End Sub

#End Region

#Region "Methods"

    Public Function Process(ByVal v As NACKFrame) As NACKFrame()

        Dim outBuffers As New List(Of NACKFrame)

        Dim seq As Int64 = v.SequenceNumber

        If m_NextSequenceNumber = -1 Then
            m_NextSequenceNumber = seq
        End If

        If seq > m_MaxSequenceNumber Then
            m_MaxSequenceNumber = seq
        End If

        If seq < m_NextSequenceNumber Then
            'Ignore seq "behind" our reported next number.
            Return Nothing
        End If

        Dim missingPacket As Boolean = False

        Dim lostPackets As New List(Of Int64)
        ' Every number from the expected one up to seq - 1 is either held, and added to the output
        ' in order, or missing. Example: next 10, seq 13 and 11 held give lost 10 and 12.
        For i As Int64 = m_NextSequenceNumber To seq - 1
            If m_Buffers.ContainsKey(i) Then
                outBuffers.Add(m_Buffers(i))
            Else
                missingPacket = True
                lostPackets.Add(i)
            End If
        Next

        outBuffers.Add(v)

        If seq < m_MaxSequenceNumber Then
        End If

        If missingPacket = True Then

            ' Example: next 100, seq 130, 10 missing give totalExpected 30 > 20 and 10/30 = 0.33 >
            ' 0.3, so the buffer gives up; next 10, seq 13, 2 missing give 3, not above 20, so
            ' NACKs are sent.
            Dim totalExpected As Integer = CInt(seq - m_NextSequenceNumber)
            Dim percentLost As Single = lostPackets.Count
            percentLost /= totalExpected

            '// Test against MAX_PACKET_LOSS_PERCENT if check if the packet loss is to great and if so, current frame will be dropped and the decoder resynced.
            If totalExpected > m_Count Or (totalExpected > MIN_PACKET_LOSS_CHECK And percentLost > MAX_PACKET_LOSS_PERCENT) Then
                '' We've lost so many packets we're probably blowing the NACK buffer.
                '// We have failed to receive a packet and our NACK catchup would put us behind the sliding window of NACK/retransmit data.
                m_NextSequenceNumber = seq + 1
                ' Giving up delivers the held packets and the new one, skips the missing numbers
                ' for good, and forgets all held packets and request times.
                m_Buffers.Clear()
                m_RecentNACKS.Clear()
                Return outBuffers.ToArray()
            Else
                ' The new packet is held, not delivered, and Nothing is returned until a later
                ' call fills the gap.
                SendNACKs(lostPackets)

                If m_Buffers.ContainsKey(seq) = False Then
                    m_Buffers.Add(seq, v)
                End If

                Return Nothing
            End If
        End If

        ' Reached only when seq equals the expected number, since the expected number is never
        ' held; any keys below seq are dropped.
        Dim po() As Int64 = m_Buffers.Keys.ToArray()
        For Each odd As Int64 In po
            If odd < seq Then
                m_Buffers.Remove(odd)
            End If
        Next

        ' Moves past seq and releases each consecutive held packet. Example: next 10 with 11 and
        ' 12 held, packet 10 arrives: output 10, 11, 12, and next becomes 13.
        While True
            m_NextSequenceNumber += 1
            Dim f As NACKFrame = Nothing
            If m_Buffers.TryGetValue(m_NextSequenceNumber, f) = True Then
                outBuffers.Add(f)
                m_Buffers.Remove(m_NextSequenceNumber)
            Else
                Exit While
            End If
        End While

        Return outBuffers.ToArray()

    End Function

#End Region

#Region "NACK Request"
    ''' <summary>
    ''' Each GenericNack has a base PacketId plus flags for up to the 16 numbers after it. Example:
    ''' lost 10, 12, 30 give one entry with base 10 and flag 2, then a second entry with base 30.
    ''' </summary>
    Private Sub SendNACKs(ByVal seqs As List(Of Int64))

        Dim timestamp As Int64 = DateTime.UtcNow.Ticks
        Dim nacks As New List(Of GenericNack)
        Dim nack As GenericNack = Nothing

        For i As Integer = 0 To seqs.Count - 1

            Dim canRequest As Boolean = True
            If m_RecentNACKS.ContainsKey(seqs(i)) Then
                Dim lastSeen As Int64 = m_RecentNACKS(seqs(i))
                ' NACK_TIMEOUT is in DateTime ticks of 100 ns, so 1,800,000 ticks is 0.18 s. A
                ' number requested more recently is skipped; after that its time is refreshed and
                ' it is requested again.
                If (timestamp - lastSeen) < NACK_TIMEOUT Then
                    canRequest = False
                Else
                    m_RecentNACKS(seqs(i)) = timestamp
                End If
            Else
                m_RecentNACKS.Add(seqs(i), timestamp)
            End If

            If canRequest = True Then

                ' Mod 65536 brings the number into the 16-bit RTP range used in the request.
                Dim lseq As Int64 = seqs(i) Mod 65536
                If nack Is Nothing Then
                    nack = New GenericNack()
                    nack.PacketId = CInt(lseq)
                Else
                    ' Numbers join the current entry only when they are above its base by at most
                    ' 16; anything else, including a wrap from 65535 to 0, starts a new entry.
                    If lseq > nack.PacketId And lseq <= (nack.PacketId + 16) Then
                        nack.SetLostPacketIdPlus(CInt(lseq - nack.PacketId), True)
                    Else
                        PrintNackRequest(nack)
                        nacks.Add(nack)

                        nack = New GenericNack()
                        nack.PacketId = CInt(lseq)
                    End If
                End If

            End If
        Next

        If nack IsNot Nothing Then
            PrintNackRequest(nack)
            nacks.Add(nack)
        End If

        ' All entries go out in one control frame, and nothing is sent when every number was
        ' skipped.
        If nacks.Count > 0 AndAlso m_Instance IsNot Nothing Then
            m_Instance.SendControlFrame(New VALMEBEX.IceLink.GenericNackControlFrame(nacks.ToArray()))
        End If

    End Sub

    Private Sub PrintNackRequest(ByVal g As GenericNack)
    End Sub

    Private Const NACK_TIMEOUT As Int64 = 1800000
    Private Const MAX_PACKET_LOSS_PERCENT As Single = 0.3F
    Private Const MIN_PACKET_LOSS_CHECK As Int32 = 20
#End Region

End Class
