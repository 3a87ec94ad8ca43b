' Plugs fragment reassembly into the IceLink video pipeline as a VP8 depacketizer. Each incoming
' buffer is treated as one RTP packet, and a frame is raised downstream only when the accumulator
' yields a complete VP8 frame.
Imports Microsoft.VisualBasic
Imports VALMEBEX.IceLink
Imports VALMEBEX.IceLink.Vp8

Namespace VP8Custom
	Public Class Depacketizer
		Inherits VideoDepacketizer

#Region "Fields"

		Private _Accumulator As New Accumulator()

#End Region

#Region "Properties"

		Public Overloads Overrides ReadOnly Property Label() As String
			Get
				Return "VP8 Depacketizer"
			End Get
		End Property

		Protected Overloads Overrides Function IsKeyFrame(inputBuffer As DataBuffer) As Boolean
			Return Vp8.Utility.IsKeyFrame(inputBuffer)
		End Function

#End Region

#Region "Constructors"

		Public Sub New()
			MyBase.New(New Vp8.Format())
		End Sub

		Public Sub New(source As IVideoSource)
			Me.New()
			AddSource(source)
		End Sub

#End Region

#Region "Methods"

		Protected Overloads Overrides Sub DoProcessFrame(frame As VideoFrame, inputBuffer As VideoBuffer)
			Dim newSequenceNumber As Long = 0
			Dim outputBuffer = Depacketize(inputBuffer, newSequenceNumber)
			If outputBuffer IsNot Nothing Then
                ' The reassembled frame keeps the input buffer's width and height and is tagged
                ' with this depacketizer's output format.
                frame.AddBuffer(New VideoBuffer(inputBuffer.Width, inputBuffer.Height, outputBuffer, OutputFormat))
				RaiseFrame(frame)
			End If
		End Sub

		Protected Overrides Function Depacketize(packet As VideoBuffer, ByRef newSequenceNumber As Long) As DataBuffer
            Dim result = _Accumulator.Add(RtpPacket.Wrap(packet.DataBuffer))
			If result IsNot Nothing Then
				' Stale groups are pruned only after a successful reassembly, so ageing advances
				' once per completed frame rather than once per packet.
				Dim clearedPacketCount As Integer = _Accumulator.ClearAged()
				If clearedPacketCount > 0 Then
					Log.Debug(String.Format("{0} VP8 packet(s) could not be reassembled and were discarded.", clearedPacketCount.ToString()))
				End If
			End If
			Return result
		End Function

		Protected Overrides Sub DoDestroy()
		End Sub

#End Region
	End Class
End Namespace
