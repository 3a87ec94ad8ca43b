''' <summary>
''' Holds one frame's input surface, output buffer, sync handle and timing.
''' </summary>
Class JPEGBufferPair
	Public Surface As JPEGSurface
	Public Buffer As IntelMediaBuffer
	Public Sync As IntPtr
	Public Flags As Int32
	Public rtTimestamp As Int64
	Public rtTimelength As Int64
End Class
