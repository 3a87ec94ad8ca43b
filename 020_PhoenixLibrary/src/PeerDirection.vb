''' <summary>
''' Two directions between peers: server to client, or client to server.
''' </summary>
Public Enum PeerDirection
    ServerClient
    ClientServer
End Enum
