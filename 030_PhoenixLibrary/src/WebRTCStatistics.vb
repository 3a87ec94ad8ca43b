''' <summary>
''' Supplies statistics for WebRTCInstance
''' </summary>
''' <remarks></remarks>
Public Structure WebRTCStatistics
    ''' <summary>
    ''' When bytes sent or bytes received, this is the video width or audio frequency
    ''' </summary>
    ''' <remarks></remarks>
    Public WidthSampleRate As Integer
    ''' <summary>
    ''' When bytes sent or bytes received, this is the video height
    ''' </summary>
    ''' <remarks></remarks>
    Public Height As Integer
    ''' <summary>
    ''' If positive, the number of bytes sent. If negative,  bytes received
    ''' </summary>
    ''' <remarks></remarks>
    Public Bytes As Long
    Public BytesPerSecond As Long
    Public LastBytes As Long
    Public EstimatedBitrate As Integer
    Public FramesSamples As Long
    Public FramesSamplesLost As Long
    Public FramesSamplesPerSecond As Long
    Public KeyFrames As Integer
    Public LastFramesSamples As Long
    Public Packets As Long
    Public LastPackets As Long
    Public PacketsPerSecond As Long
    Public PacketsLost As Long
    Public LastPacketsLost As Long
    Public PacketsLostPerSecond As Long
    Public PacketLossPercent As Double
    Public ResentPackets As Integer
    Public Latency As Long
    Public Address As String
    Public Codec As String
    ''' <summary>
    ''' Video gives "1280x720". Audio has Height 0, so only the sample rate is returned, e.g.
    ''' "48000".
    ''' </summary>
    Public Function GetResolution() As String
        If Height > 0 Then
            Return WidthSampleRate & "x" & Height
        End If
        Return WidthSampleRate
    End Function
End Structure
