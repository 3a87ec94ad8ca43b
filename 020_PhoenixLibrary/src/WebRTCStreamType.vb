''' <summary>
''' Stream kind, video or audio, with None as the zero value.
''' </summary>
Public Enum WebRTCStreamType
	None = 0
	Video = 10
	Audio = 20
End Enum
