''' <summary>
''' RTCP feedback kinds; WebRTCSession requests a key frame when it sees PLI.
''' </summary>
Public Enum WebRTCRTCPType
	None = 0
	PLI = 10
End Enum
