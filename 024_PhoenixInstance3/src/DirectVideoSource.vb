' Sends video the caller has already encoded. Send wraps the bytes, has the instance's video
' packetizer split them into RTP packets, and raises the frame along with sent-packet and
' encoded-sample statistics. Start and stop do nothing, since frames arrive only through Send.
Imports System.Drawing
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Friend Class DirectVideoSource
	Inherits VideoSource

	Private m_Codec As IceLink3Packetizer
	Private m_Instance As IceLink3Instance
	Private m_EncodedVideoFormat As VideoFormat

	Public Sub New(instance As IceLink3Instance)
		MyBase.New(instance.CreateVideoFormat())

		m_Codec = instance.CreateVideoPacketizer()
		m_Instance = instance

		' A clone is changed so that OutputFormat itself stays packetized, while the copy marks
		' the wrapped input as not yet packetized.
		m_EncodedVideoFormat = OutputFormat.Clone()
		m_EncodedVideoFormat.IsPacketized = False
	End Sub

	Protected Overrides Function DoStart() As VALMEBEX.IceLink.Future(Of Object)
		Return PromiseBase(Of Object).ResolveNow
	End Function

	Protected Overrides Function DoStop() As VALMEBEX.IceLink.Future(Of Object)
		Return PromiseBase(Of Object).ResolveNow
	End Function

	Protected Overrides Sub DoDestroy()
		m_Codec.Destroy()
	End Sub

	Public Overrides ReadOnly Property Label As String
		Get
			Return "VideoSource"
		End Get
	End Property

	Public Sub Send(data As PhoenixLibrary.WebRTCData, sz As System.Drawing.Size, systemTimestamp As Int64)
		Dim inputBuffer As VideoBuffer = New VideoBuffer(sz.Width, sz.Height, VALMEBEX.IceLink.DataBuffer.Wrap(data.Data, data.Index, data.Length), m_EncodedVideoFormat)

		Dim f As VideoFrame = New VALMEBEX.IceLink.VideoFrame()
		f.SystemTimestamp = systemTimestamp
		f.Timestamp = data.Timestamp
		f.SynchronizationSource = -1

		m_Codec.Packetize(f, inputBuffer)

		' LastBuffer stays Nothing when the packetizer produced no packets; in that case nothing
		' is raised or counted.
		If f.LastBuffer IsNot Nothing Then
			RaiseFrame(f)
			m_Instance.PacketsSent(f.LastBuffer.DataBuffers, True)
			m_Instance.SamplesEncoded(1, sz.Width, sz.Height, True)
		End If
	End Sub
End Class
