' Reassembles VP8 frames from RTP packets. Each packet is parsed into a Fragment. One that is both
' first and last is returned at once; the others are grouped by RTP timestamp in an Assembler,
' which is removed and assembled once it forms a gap-free run. ClearAged drops groups that never
' complete.
Imports Microsoft.VisualBasic
Imports System.Collections.Generic
Imports System.Linq
Imports VALMEBEX.IceLink
Imports VALMEBEX.IceLink.Vp8

Imports PhoenixLibrary

Namespace VP8Custom
	Friend Class Accumulator
		Private FragmentedPacketsMap As New Dictionary(Of String, Assembler)()
        ''' <summary>
        ''' Built with 65536, the size of the 16-bit RTP sequence space; its GetNext result becomes
        ''' each fragment's SequenceNumber.
        ''' </summary>
        Private m_WOC As WrapAroundHelper = New WrapAroundHelper(65536)

#Region "Methods"

		Public Function ClearAged() As Integer
			' Keys are copied first because removing from a Dictionary while enumerating its Keys
			' throws.
			Dim toRemove As New List(Of String)()
			For Each key As String In FragmentedPacketsMap.Keys
                toRemove.Add(key)
			Next
			Dim result As Integer = 0
			For Each key As String In toRemove
				Dim currentAssembler = FragmentedPacketsMap(key)
				' Every pending group ages on each call, so with the default MaxAge of 2 a group
				' is dropped on the second call after it was created.
				currentAssembler.IncreaseAge()
				If currentAssembler.IsAged Then
					FragmentedPacketsMap.Remove(key)
					result += 1
				End If
			Next
			Return result
		End Function

		Public Sub ClearAll()
			FragmentedPacketsMap.Clear()
		End Sub

		Public Function Add(rtpPacket As RtpPacket) As DataBuffer
            Dim newFragment = ExtractFragment(rtpPacket)
            If newFragment Is Nothing Then
                Return Nothing
            End If
            If newFragment.First AndAlso newFragment.Last Then
                Return newFragment.Buffer
            Else
                Dim packetTime = rtpPacket.Timestamp.ToString()
                Dim existingAssembler As Assembler = Nothing
                If FragmentedPacketsMap.TryGetValue(packetTime, existingAssembler) Then
                    existingAssembler.Add(newFragment)
                    If existingAssembler.IsComplete Then
                        FragmentedPacketsMap.Remove(packetTime)
                        Return existingAssembler.Assemble()
                    End If
                Else
                    ' A new group holds one fragment that is not both first and last, so it cannot
                    ' be complete yet and is not checked.
                    FragmentedPacketsMap(packetTime) = New Assembler(newFragment)
                End If
                Return Nothing
            End If
        End Function

		Private Function ExtractFragment(rtpPacket As RtpPacket) As Fragment
			Dim vp8Packet = Packet.Wrap(rtpPacket.Payload)
			If vp8Packet Is Nothing OrElse vp8Packet.Payload Is Nothing Then
				Return Nothing
			End If
			Dim result = New Fragment()
			result.First = vp8Packet.StartOfPartition
			result.Last = rtpPacket.Marker
			result.SequenceNumber = m_WOC.GetNext(rtpPacket.SequenceNumber)
			result.Buffer = vp8Packet.Payload
			Return result
		End Function

#End Region
	End Class
End Namespace
