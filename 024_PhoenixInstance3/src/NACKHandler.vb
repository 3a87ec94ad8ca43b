' Answers RTCP generic NACKs for a video stream by resending the requested RTP packets through
' transport and sender members reached by reflection. ProcessNacks expands each NACK into packet
' IDs, drops duplicates and resends them when the per-tick budget allows. UpdateSendStatisticsTick
' must be called with send statistics, and it sets that budget to 40% of the packets sent since
' the previous tick.
Imports System.Reflection
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class NACKHandler
	Const rtpTransportName As String = "get_RtpTransport"
	Const rtpSenderName As String = "get_FirstSender"
	Const resendName As String = "ResendRtpPacket"

	Private m_rtpTransportMethod As MethodInfo
	Private m_VideoStream As VideoStream

	Private Function GetMethod(o As Object, name As String) As MethodInfo
		'Must do this because we can't find the proper method if we use .GetMethod
		For Each elem As MethodInfo In o.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
			If elem.Name = name Then
				Return elem
			End If
		Next
		Return Nothing
	End Function

	Private m_rtpSender As Object = Nothing
	Private m_resendMethod As MethodInfo = Nothing
	''' <summary>
	''' Repeated on every resend attempt; if a getter returns Nothing, the previously found
	''' sender and method stay in use. The resend method is the transport's sender's.
	''' </summary>
	Private Sub TryGetResendMethod()
		If m_rtpTransportMethod IsNot Nothing Then
			' get_RtpTransport is a property getter, so it is invoked with no arguments.
			Dim rtpTransportObject As Object = m_rtpTransportMethod.Invoke(m_VideoStream, Nothing)
			If rtpTransportObject IsNot Nothing Then
				Dim rtpSenderObject As Object = GetMethod(rtpTransportObject, rtpSenderName).Invoke(rtpTransportObject, Nothing)
				If rtpSenderObject IsNot Nothing Then
					m_rtpSender = rtpSenderObject
					m_resendMethod = GetMethod(rtpSenderObject, resendName)
				End If
			End If
		End If
	End Sub

	Private m_LastPacketCount As Integer = 0
	Private m_MaxPacketsPerSecond As Integer = 0
	Private m_ResentPacketsCount As Integer = 0

	Public Sub UpdateSendStatisticsTick(s As WebRTCStatistics)
		Dim inc As Long = s.Packets - m_LastPacketCount
		' E.g. Packets going from 1000 to 1500 gives inc 500 and a budget of 200 resends until the
		' next tick.
		m_MaxPacketsPerSecond = CType(inc * RESEND_MAX_PERCENT, Integer)
		m_LastPacketCount = CType(s.Packets, Integer)
		m_ResentPacketsCount = 0
	End Sub

	Private m_TotalResentPackets As Integer = 0
	Private Const RESEND_MAX_PERCENT As Single = 0.4
	Public Sub ProcessNacks(g As GenericNackControlFrame)
		Try
			If g IsNot Nothing Then
				Dim nackList As List(Of Integer) = New List(Of Integer)

				Dim nacks = g.GenericNacks
				If nacks IsNot Nothing Then
					For Each nack As GenericNack In nacks
						If Not nackList.Contains(nack.PacketId) Then
							nackList.Add(nack.PacketId)
						End If

						' Bit i of the mask marks PacketId + i as lost too; Mod 65536 wraps 16-bit
						' sequence numbers, e.g. PacketId 65535 with i = 1 gives 0.
						For i As Integer = 1 To nack.LostPacketIdPlusLength
							If nack.GetLostPacketIdPlus(i) Then
								Dim packetID As Integer = (nack.PacketId + i) Mod 65536
								If Not nackList.Contains(packetID) Then
									nackList.Add(packetID)
								End If
							End If
						Next
					Next

					' The budget is checked only before a batch, so a single batch may go past it;
					' before the first tick the budget is 0 and nothing is resent.
					If nackList.Count > 0 AndAlso m_ResentPacketsCount < m_MaxPacketsPerSecond Then
						TryGetResendMethod()

						If m_resendMethod IsNot Nothing Then
							For Each n As Integer In nackList
								m_resendMethod.Invoke(m_rtpSender, New Object() {n})
							Next

							m_ResentPacketsCount += nackList.Count
							m_TotalResentPackets += nackList.Count
						End If
					End If
				End If
			End If
		Catch exp As Exception

		End Try
	End Sub

	Public ReadOnly Property TotalResentPackets As Integer
		Get
			Return m_TotalResentPackets
		End Get
	End Property

	Public Sub New(c As VideoStream)
		m_rtpTransportMethod = GetMethod(c, rtpTransportName)
		m_VideoStream = c
	End Sub
End Class
