' Talks to a relay web service over HTTP. Shared functions create or validate a session and switch
' STUN with one-off GET requests. An instance, bound to a session key and an authentication key,
' posts messages and polls for the peer's messages. The direction chosen at construction decides
' which command codes are sent, so the server side and the client side read each other's queue.
' One WebClientTimeout serves both instance calls and is locked around each request, since a
' WebClient handles only one operation at a time.
Imports System.Net
Imports System.Collections.Specialized
Imports System.IO

Friend Class WebRTCHost

    Private m_Key As string
    Private m_URL As String = "https://www.relayhost.example/webrtc.ashx"
    Private m_Client As New WebClientTimeout(TIMEOUT)
    Private m_Direction As PeerDirection
    Private m_AuthKey As String
    Private Const TIMEOUT As Integer = 5000

    Public Shared Function CreateSession(ByVal authenticationKey As String) As String
        Dim wc As New WebClientTimeout(TIMEOUT)
        ' Returns the response body unchanged; unlike the other shared calls, a network or HTTP
        ' error propagates to the caller.
        Dim str As String = wc.DownloadString(WebRTCConstants.HOST_URL & "webrtc.ashx?C=CreateSession&A=" & authenticationKey)
        Return str

    End Function

    Public Shared Function ValidateSession(ByVal authenticationKey As String, ByVal key As String) As Boolean
        Try
            Dim wc As New WebClientTimeout(TIMEOUT)
            ' The body is ignored: any request that completes counts as valid, and any exception,
            ' including a timeout or an error status, yields False.
            Dim str As String = wc.DownloadString(WebRTCConstants.HOST_URL & "webrtc.ashx?C=ValidateSession&A=" & authenticationKey & "&K=" & key)
            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Turns STUN on or off for the session; like ValidateSession, any failure yields False.
    ''' </summary>
    Public Shared Function SetSTUN(ByVal authenticationKey As String, ByVal key As String, ByVal enabled As Boolean) As Boolean
        Try
            Dim wc As New WebClientTimeout(TIMEOUT)
            Dim str As String = wc.DownloadString(WebRTCConstants.HOST_URL & "webrtc.ashx?C=SetSTUN&A=" & authenticationKey & "&K=" & key & "&E=" & If(enabled, "1", "0"))
            Return True

        Catch ex As Exception
            Return False

        End Try

    End Function

    Public Sub New(ByVal key As String, ByVal authenticationKey As String, ByVal serverMode As Boolean)
        Try
            m_AuthKey = authenticationKey
            m_Key = key

            ' Server mode posts with CSM and polls SRM; client mode posts with SSM and polls CRM.
            If serverMode Then
                m_Direction = PeerDirection.ServerClient
            Else
                m_Direction = PeerDirection.ClientServer
            End If

        Catch ex As WebException
            If ex.Response IsNot Nothing Then
                Using sr = New StreamReader(ex.Response.GetResponseStream())
                    Throw New WebRTCException(sr.ReadToEnd())
                End Using
            Else
                Throw
            End If
        End Try
    End Sub

    Public ReadOnly Property Direction As PeerDirection
        Get
            Return m_Direction
        End Get
    End Property


    Public ReadOnly Property Key As String
        Get
            Return m_Key
        End Get
    End Property


    Public Sub SendMessage(ByVal type As String, ByVal message As String)
        Dim data = New NameValueCollection()
        data("Key") = m_Key
        data("Command") = "CSM"
        If m_Direction = PeerDirection.ClientServer Then
            data("Command") = "SSM"
        End If
        data("Auth") = m_AuthKey
        ' type goes inside quotes without escaping and message is inserted raw, so message must
        ' already be JSON. For example, type offer with message {"sdp":"x"} produces
        ' {"type":"offer","message":{"sdp":"x"}}.
        Dim messageJSON As String = "{""type"":""" & type & """,""message"":" & message & "}"
        data("Message") = messageJSON
        SyncLock m_Client
            m_Client.UploadValues(m_URL, data)
        End SyncLock
    End Sub

    Public Function GetNextMessages() As String
        ' Query values are appended without URL encoding, so a key or auth key containing & or =
        ' would break the request.
        Dim URL As String = m_URL & "?K=" & m_Key & "&A=" & m_AuthKey & "&C="
        If m_Direction = PeerDirection.ClientServer Then
            URL = URL & "CRM"
        Else
            URL = URL & "SRM"
        End If

        SyncLock m_Client
            Dim response = m_Client.DownloadString(URL)
            ' An empty body is reported as Nothing, so callers have one value to check when no
            ' messages are waiting.
            If String.IsNullOrEmpty(response) Then
                Return Nothing
            End If
            Return response
        End SyncLock
    End Function
End Class
