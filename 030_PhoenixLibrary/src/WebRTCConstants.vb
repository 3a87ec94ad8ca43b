''' <summary>
''' Shared service endpoints and frame timing; FRAME_INTERVAL times FRAME_RATE comes to about
''' 10,000,000.
''' </summary>
Public Class WebRTCConstants
    Public Const HOST_URL = "https://www.relayhost.example/"
    Public Const DEFAULT_TURN_SERVER = "turn:turn.relayhost.example:10349"
    Public Const FRAME_INTERVAL As Integer = 333667
    Public Const FRAME_RATE As Single = 29.97
End Class
