''' <summary>
''' Version1 is the in-house BandwidthEstimator; Library leaves the video bandwidth to the WebRTC
''' library's own adaptation.
''' </summary>
Public Enum BandwidthEstimatorType
    Library = 0
    Version1 = 1
End Enum
