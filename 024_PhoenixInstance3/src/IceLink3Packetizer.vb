' Abstract video codec adapter shared by DirectVideoSink and DirectVideoSource. Depacketize
' returns an assembled buffer or Nothing, and Packetize fills the frame's LastBuffer for sending.
Imports VALMEBEX.IceLink
Imports PhoenixLibrary

Public MustInherit Class IceLink3Packetizer
	Protected m_NeedKeyFrame As Boolean = False
	Public MustOverride Function Depacketize(frame As VideoFrame, inputBuffer As VideoBuffer) As VALMEBEX.IceLink.DataBuffer

	Public MustOverride Sub Packetize(frame As VideoFrame, inputBuffer As VideoBuffer)
	Public MustOverride Sub Destroy()

	Public Overridable Sub ProcessSdpMediaDescription(mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, isOffer As Boolean, isLocalDescription As Boolean)
	End Sub
End Class
