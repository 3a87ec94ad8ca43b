' Answers retransmission requests from the remote peer for video sent by this side. ProcessNacks
' expands each GenericNack's base id and flag bits into a list of distinct 16-bit sequence
' numbers. While under a budget, it calls the video stream's RTP transport resend method once for
' each number. UpdateSendStatisticsTick resets that budget to 40% of the packets sent since the
' previous tick. The transport getter is found by name through reflection in the constructor, and
' the resend method is looked up again before each batch.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary
Imports System.Reflection

Class NACKHandler

#Region "Fields"

    ''' <summary>
    ''' Property getters appear to reflection as get_ plus the property name, so this finds the
    ''' RtpTransport getter.
    ''' </summary>
    Private Const rtpTransportName As String = "get_RtpTransport"

    Private m_rtpTransportMethod As MethodInfo = Nothing
    Private m_VideoStream As VALMEBEX.IceLink.VideoStream
    Private m_rtpTransport As Object = Nothing
    Private m_resendMethod As MethodInfo = Nothing

#End Region

#Region "Constructors"

    Public Sub New(ByVal c As VALMEBEX.IceLink.VideoStream)
        m_rtpTransportMethod = GetMethod(c, rtpTransportName)
        m_VideoStream = c
    End Sub

#End Region

#Region "Methods"

    Private Function GetMethod(ByVal o As Object, ByVal name As String) As MethodInfo

        ' Public and non-public instance methods are searched; the first with a matching name is
        ' returned whatever its parameters, or Nothing if none matches.
        For Each mi As MethodInfo In o.GetType().GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
            If mi.Name = name Then
                Return mi
            End If
        Next
        Return Nothing
    End Function

    Private Sub TryGetResendMethod()
        If m_rtpTransportMethod IsNot Nothing Then
            ' The getter is called again before each batch, so the current transport is used.
            Dim o As Object = m_rtpTransportMethod.Invoke(m_VideoStream, Nothing)
            If o IsNot Nothing Then
                m_rtpTransport = o
                m_resendMethod = GetMethod(o, resendName)
            End If
        End If
    End Sub
#End Region

#Region "NACK Handling"

    Private m_LastPacketCount As Int32 = 0
    Private m_MaxPacketsPerSecond As Int32 = 0
    Private m_ResentPacketsCount As Int32 = 0
    Private m_TotalResentPackets As Int32 = 0

    Public Sub UpdateSendStatisticsTick(ByVal s As WebRTCStatistics)
        ' Example: 1000 packets at the last tick and 1500 now give 500 since then, a budget of
        ' 200.
        Dim packets As Int64 = s.Packets - m_LastPacketCount
        m_MaxPacketsPerSecond = CInt(packets * RESEND_MAX_PERCENT)
        m_LastPacketCount = CInt(s.Packets)

        ' The resend count restarts every tick, so the budget limits each tick, not the total.
        m_ResentPacketsCount = 0

    End Sub

    Public Sub ProcessNacks(ByVal g As VALMEBEX.IceLink.GenericNackControlFrame)

        Try
            If g IsNot Nothing Then

                Dim toResend As New List(Of Integer)
                Dim i As Integer
                Dim j As Integer
                Dim k As GenericNack

                If g.GenericNacks IsNot Nothing Then

                    For Each k In g.GenericNacks

                        If Not toResend.Contains(k.PacketId) Then
                            toResend.Add(k.PacketId)
                        End If

                        For j = 1 To k.LostPacketIdPlusLength
                            If k.GetLostPacketIdPlus(j) = True Then
                                ' Each set flag j adds PacketId + j wrapped at 65536: base 65530
                                ' with flag 10 gives 4.
                                i = (k.PacketId + j) Mod 65536
                                If Not toResend.Contains(i) Then
                                    toResend.Add(i)
                                End If
                            End If
                        Next j
                    Next k

                    ' The budget is checked once per batch, so a whole batch is resent once the
                    ' count is under the limit: count 190, limit 200 and a batch of 30 reach 220.
                    If toResend.Count > 0 AndAlso m_ResentPacketsCount < m_MaxPacketsPerSecond Then

                        TryGetResendMethod()

                        If m_resendMethod IsNot Nothing Then

                            For Each l As Integer In toResend
                                ' Each sequence number is passed as the only argument of the
                                ' resend method.
                                m_resendMethod.Invoke(m_rtpTransport, New Object() {l})
                            Next

                            m_ResentPacketsCount += toResend.Count
                            m_TotalResentPackets += toResend.Count
                        End If
                    End If
                End If

            End If
        Catch ex As Exception

        End Try

    End Sub

    Public ReadOnly Property TotalResentPackets As Int32
        Get
            Return m_TotalResentPackets
        End Get
    End Property
#End Region

    Private Const resendName As String = "ResendRtpPacket"
    Private Const RESEND_MAX_PERCENT As Single = 0.4F

End Class
