''' <summary>
''' Server provider that returns the array given to its constructor, as it was passed.
''' </summary>
Public Class WebRTCServerProviderImpl
    Implements IWebRTCServerProvider

    Dim m_Servers() As WebRTCServer

    Public Sub New(ByVal servers() As WebRTCServer)
        m_Servers = servers
    End Sub

    Function GetServers() As WebRTCServer() Implements IWebRTCServerProvider.GetServers
        Return m_Servers
    End Function

End Class
