''' <summary>
''' Supplies the array of WebRTCServer entries for the caller to use.
''' </summary>
Public Interface IWebRTCServerProvider
    Function GetServers() As WebRTCServer()
End Interface
