''' <summary>
''' Counters for one stream. GetResolution returns "640x480" when Height is above 0, and only
''' WidthSampleRate otherwise, e.g. "48000".
''' </summary>
Public Structure WebRTCStatistics
    ''' <summary>
    ''' GetResolution uses this value as the first term when Height is positive, and returns it
    ''' alone otherwise.
    ''' </summary>
    Public WidthSampleRate As Integer
    Public Height As Integer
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

    Public Function GetResolution() As String
        ' A zero or negative Height takes the Else branch, so only a strictly positive Height
        ' gives the two-part form.
        If (Height > 0) Then
            ' With WidthSampleRate 1280 and Height 720, this returns "1280x720".
            Return CStr(WidthSampleRate) + "x" + CStr(Height)
        Else
            Return CStr(WidthSampleRate)
        End If
    End Function
End Structure
