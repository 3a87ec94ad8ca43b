' Base for the packetizers used by DirectVideoSink and DirectVideoSource: subclasses must
' depacketize, packetize and release resources on Destroy, and may react to SDP descriptions.
Imports VALMEBEX.IceLink

Public MustInherit Class IceLink3Packetizer

    ''' <summary>
    ''' Key-frame flag for subclasses; nothing in this class sets or reads it beyond the False
    ''' default.
    ''' </summary>
    Protected m_NeedKeyFrame As Boolean = False

    Public MustOverride Function Depacketize(ByVal frame As VideoFrame, ByVal inputBuffer As VideoBuffer) As DataBuffer
    Public MustOverride Sub Packetize(ByVal frame As VideoFrame, ByVal inputBuffer As VideoBuffer)
    Public Overridable Sub ProcessSdpMediaDescription(ByVal mediaDescription As Sdp.MediaDescription, ByVal isOffer As Boolean, ByVal isLocalDescription As Boolean)

    End Sub
    Public MustOverride Sub Destroy()

End Class
