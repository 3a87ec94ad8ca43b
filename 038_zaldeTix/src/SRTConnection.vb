' Wraps SRT sockets in two roles behind the SRTSendReceive surface: SRTCaller connects out to one
' endpoint, or meets a peer in rendezvous mode, while SRTListener binds, listens and accepts
' incoming peers. Each starts a VCThread running its ProcFunc, which does one connection step and
' then sleeps a second. Once a link is up, receiving mode wraps the socket in an SRTDecoder whose
' frame, sample and data events are raised again by the wrapper. Sending mode wraps it in SRTSend
' objects that Write feeds. The data-enabled flag set through SetDataEnabled is copied onto each
' decoder created afterwards.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets

Public Class SRTCaller
    Inherits SRTSendReceive

    ''' <summary>
    ''' The active link, an SRTDecoder in receiving mode or an SRTSend otherwise, and Nothing while
    ''' not connected. Its ThreadException is forwarded by the handler further down.
    ''' </summary>
    Private WithEvents m_SendReceive As SRTBase
    ''' <summary>
    ''' Typed views of m_SendReceive, set alongside it so decoder events are handled and Write can
    ''' reach the sender. Both are cleared whenever the link is dropped.
    ''' </summary>
    Private WithEvents m_Decoder As SRTDecoder
    Private m_Sender As SRTSend

    Private WithEvents m_Thread As VCThread

    ''' <summary>
    ''' The remote endpoint. Its address family picks the IPv4 or IPv6 socket-address path, and
    ''' GetLastDestination reports it.
    ''' </summary>
    Private m_EndPoint As IPEndPoint

    Private m_ReceiverDevice As VCDevice
    Private m_Receiver As Boolean
    Private m_Options As SRTConnectOptions

    ''' <summary>
    ''' Stores the settings and starts the worker thread right away, so connecting begins during
    ''' construction. receiverDevice is only used when receiver is True.
    ''' </summary>
    Sub New(ep As IPEndPoint, o As SRTConnectOptions, receiver As Boolean, Optional receiverDevice As VCDevice = Nothing)
        m_Options = o
        m_Receiver = receiver
        m_ReceiverDevice = receiverDevice

        m_EndPoint = ep

        m_Thread = New VCThread
        m_Thread.StartThread(AddressOf ProcFunc, Nothing)
    End Sub

    Private Sub m_Thread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_Thread.ThreadException
        OnThreadException(e.Exception, "SRTConnect.Thread")
    End Sub

    ''' <summary>
    ''' Does one connection step. With no link it creates and configures a socket, connects or
    ''' rendezvouses, and on success wraps the socket. With a link that has dropped, it disposes and
    ''' clears the link so a later pass reconnects. A failed attempt closes the socket and leaves
    ''' m_SendReceive Nothing, so the next pass starts over.
    ''' </summary>
    Private Sub ProcFunc()
        ' The local copy makes the null check and the IsConnected check look at the same object.
        Dim sendReceive = m_SendReceive
        If sendReceive Is Nothing Then
            Dim r As Integer
            Dim s = SRT.srt_create_socket()
            ' srt_create_socket reports failure as -1. The exception surfaces through the thread's
            ' ThreadException event.
            If s = -1 Then
                Throw New VCException("Could not create SRT socket")
            End If

            SRT.ConfigureOptions(s, m_Options.Options)

            r = 0
            ' Rendezvous needs a local bind endpoint from the options as well as the remote one.
            ' Any other flag takes the plain caller path.
            If m_Options.Flags = SRTConnectFlags.Rendezvous Then
                Dim s_conn_timeout As Integer = 300

                ' this timeout set to 300 milliseconds
                SRT.srt_setsockflag(s, SRT.SRT_SOCKOPT.SRTO_CONNTIMEO, s_conn_timeout, Runtime.InteropServices.Marshal.SizeOf(s_conn_timeout))

                If m_EndPoint.AddressFamily = AddressFamily.InterNetworkV6 Then
                    Dim ipv6Flag As Integer = 1
                    ' IPV6ONLY set to 1 keeps the IPv6 socket from also serving IPv4-mapped
                    ' addresses. The result is only logged, and rendezvous proceeds either way.
                    r = SRT.srt_setsockflag(s, SRT.SRT_SOCKOPT.SRTO_IPV6ONLY, ipv6Flag, Runtime.InteropServices.Marshal.SizeOf(ipv6Flag))
                    VCLogging.WriteInfo("SRT.Rendezvous.ConfigureIPv6: " & r)

                    Dim sin6 As SRT.sockaddr_in6 = SRT.CreateSocketAddressV6(m_EndPoint)
                    Dim sin6_bind As SRT.sockaddr_in6 = SRT.CreateSocketAddressV6(m_Options.LocalEndPoint)
                    r = SRT.srt_rendezvous(s, sin6_bind, Runtime.InteropServices.Marshal.SizeOf(sin6_bind), sin6, Runtime.InteropServices.Marshal.SizeOf(sin6))
                Else
                    Dim sin As SRT.sockaddr_in = SRT.CreateSocketAddressV4(m_EndPoint)
                    Dim sin_bind As SRT.sockaddr_in = SRT.CreateSocketAddressV4(m_Options.LocalEndPoint)
                    r = SRT.srt_rendezvous(s, sin_bind, Runtime.InteropServices.Marshal.SizeOf(sin_bind), sin, Runtime.InteropServices.Marshal.SizeOf(sin))
                End If
            Else ' regular Caller
                If m_EndPoint.AddressFamily = AddressFamily.InterNetworkV6 Then
                    Dim sin6 As SRT.sockaddr_in6 = SRT.CreateSocketAddressV6(m_EndPoint)
                    r = SRT.srt_connect(s, sin6, Runtime.InteropServices.Marshal.SizeOf(sin6))
                Else
                    Dim sin As SRT.sockaddr_in = SRT.CreateSocketAddressV4(m_EndPoint)
                    r = SRT.srt_connect(s, sin, Runtime.InteropServices.Marshal.SizeOf(sin))
                End If
            End If

            ' Zero means success for both srt_connect and srt_rendezvous. OnConnected is raised
            ' before the wrapper is built, so on a first connect a handler calling IsConnected
            ' still gets False.
            If r = 0 Then
                OnConnected()

                If m_Receiver Then
                    m_SendReceive = New SRTDecoder(s, m_ReceiverDevice, m_Options.Options.DecodeDelay, m_Options.Options.AudioTrack)
                    m_Decoder = m_SendReceive
                    ' Copies the flag set through SetDataEnabled onto the new decoder, so the
                    ' setting survives reconnects.
                    m_Decoder.DataEnabled = m_DataEnabled

                    VCLogging.WriteInfo("SRT.Caller.NewReceive: " & m_EndPoint.ToString)
                Else
                    m_SendReceive = New SRTSend(s)
                    m_Sender = m_SendReceive

                    VCLogging.WriteInfo("SRT.Caller.NewSend: " & m_EndPoint.ToString)
                End If
            Else
                ' HANDLING SRT ERRORS
                SRT.srt_close(s)
            End If


        ElseIf Not sendReceive.IsConnected Then
            ' Clearing all three references together keeps Write, GetCurrentVideoCodec and the
            ' event handlers from using a dead link.
            m_SendReceive.Dispose()
            m_SendReceive = Nothing
            m_Decoder = Nothing
            m_Sender = Nothing
        End If

        ' Each pass ends with a one-second pause, which spaces out connection attempts if the
        ' thread runs ProcFunc again.
        Thread.Sleep(1000)
    End Sub

    ''' <summary>
    ''' Stores the flag in the base class and applies it to the current decoder. Decoders created
    ''' later read it from m_DataEnabled.
    ''' </summary>
    Public Overrides Sub SetDataEnabled(enabled As Boolean)
        MyBase.SetDataEnabled(enabled)

        Dim decoder = m_Decoder
        If decoder IsNot Nothing Then
            decoder.DataEnabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' The thread is told to exit and disposed first, so ProcFunc cannot build a new link after the
    ''' existing one is released.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Thread IsNot Nothing Then
            m_Thread.BeginThreadExit()

            m_Thread.Dispose()
            m_Thread = Nothing
        End If

        If m_SendReceive IsNot Nothing Then
            m_SendReceive.Dispose()
            m_Socket = 0

            m_Decoder = Nothing
            m_Sender = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Frames are passed on only while the shared SRTBase.m_E flag is set. Samples and data are
    ''' forwarded unconditionally.
    ''' </summary>
    Private Sub m_Decoder_FrameArrived(sender As Object, e As FrameArrivedEventArgs) Handles m_Decoder.FrameArrived
        If SRTBase.m_E Then
            OnFrameArrived(e)
        End If
    End Sub

    Private Sub m_Decoder_SamplesArrived(sender As Object, e As SamplesArrivedEventArgs) Handles m_Decoder.SamplesArrived
        OnSamplesArrived(e)
    End Sub

    Private Sub m_Socket_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_SendReceive.ThreadException
        OnThreadException(e.Exception, "SRTConnect.SocketThread")
    End Sub

    ''' <summary>
    ''' Drops the buffer silently when no sender link exists, for example in receiving mode or
    ''' before the first connect succeeds.
    ''' </summary>
    Public Overrides Sub Write(buffer() As Byte, len As Integer)
        Dim sender = m_Sender
        If sender IsNot Nothing Then
            If SRTBase.m_E Then
                sender.Write(buffer, len)
            End If
        End If
    End Sub

    Public Overrides Function IsConnected() As Boolean
        Dim sendReceive = m_SendReceive
        If sendReceive IsNot Nothing Then
            Return sendReceive.IsConnected
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetCurrentVideoCodec() As TSCodec
        Dim decoder = m_Decoder
        If decoder IsNot Nothing Then
            Return decoder.CurrentVideoCodec
        Else
            Return TSCodec.None
        End If
    End Function

    Private Sub m_Decoder_DataArrived(sender As Object, e As DataArrivedEventArgs) Handles m_Decoder.DataArrived
        OnDataArrived(e)
    End Sub

    Public Overrides Function GetLastDestination() As IPEndPoint
        Return m_EndPoint
    End Function

    ''' <summary>
    ''' Returns the wrapped link, or Nothing while disconnected.
    ''' </summary>
    Public Overrides Function GetSocket() As SRTBase
        Return m_SendReceive
    End Function
End Class


''' <summary>
''' Binds a local endpoint and accepts peers on a background thread. In receiving mode it keeps one
''' decoder, and a newer peer replaces the older one. In sending mode it keeps every connected peer
''' and writes to all of them.
''' </summary>
Public Class SRTListener
    Inherits SRTSendReceive

    Private m_Receiver As Boolean = False
    Private m_ReceiverDevice As VCDevice = Nothing
    Private WithEvents m_Decoder As SRTDecoder = Nothing
    ''' <summary>
    ''' Starts empty, so Write and IsConnected need no null check. It is replaced as a whole array
    ''' under m_Sync rather than edited in place.
    ''' </summary>
    Private m_Senders As SRTSend() = {}
    Private WithEvents m_ListenThread As VCThread

    Private m_LastDestination As IPEndPoint
    Private m_SRTOptions As SRTOptions

    ''' <summary>
    ''' m_Sync guards m_Senders. m_DecoderSync guards replacing and closing m_Decoder.
    ''' </summary>
    Private m_Sync As New VCLock
    Private m_DecoderSync As New VCLock

    ''' <summary>
    ''' All socket setup happens here. Any failure closes the socket and throws, so a constructed
    ''' listener always has its listen thread started.
    ''' </summary>
    Sub New(src As IPEndPoint, o As SRTOptions, receiver As Boolean, Optional receiverDevice As VCDevice = Nothing)
        m_Receiver = receiver
        m_ReceiverDevice = receiverDevice
        m_SRTOptions = o

        m_Socket = SRT.srt_create_socket()
        If m_Socket <> -1 Then
            SRT.ConfigureOptions(m_Socket, o)

            Dim r As Integer = 0
            If src.AddressFamily = AddressFamily.InterNetworkV6 Then
                ' IPV6ONLY set to 0 lets the IPv6 listener also accept IPv4 peers on the same
                ' socket.
                Dim ipv6Flag As Integer = 0
                r = SRT.srt_setsockflag(m_Socket, SRT.SRT_SOCKOPT.SRTO_IPV6ONLY, ipv6Flag, Runtime.InteropServices.Marshal.SizeOf(ipv6Flag))
                If r = 0 Then
                    VCLogging.WriteInfo("SRT.Listener.ConfigureIPv6: " & r)
                End If

                Dim sin6 As SRT.sockaddr_in6 = SRT.CreateSocketAddressV6(src)
                r = SRT.srt_bind(m_Socket, sin6, Runtime.InteropServices.Marshal.SizeOf(sin6))
            Else
                Dim sin As SRT.sockaddr_in = SRT.CreateSocketAddressV4(src)
                r = SRT.srt_bind(m_Socket, sin, Runtime.InteropServices.Marshal.SizeOf(sin))
            End If

            If r = 0 Then
                ' Allows a backlog of up to 5 pending connections.
                r = SRT.srt_listen(m_Socket, 5)
                If r = 0 Then
                    m_ListenThread = New VCThread
                    m_ListenThread.StartThread(AddressOf ProcFunc, Nothing)

                    VCLogging.WriteInfo("SRT.Listener.New: " + src.ToString)
                Else
                    CloseSocket()
                    Throw New VCException("Error listening on SRT socket: " & r)
                End If
            Else
                CloseSocket()
                Throw New VCException("Error binding to SRT socket: " & r)
            End If
        Else
            Throw New VCException("Error creating SRT socket.")
        End If
    End Sub

    ''' <summary>
    ''' Sends the same buffer to every accepted sender. Holding m_Sync keeps the array from being
    ''' swapped mid-loop.
    ''' </summary>
    Public Overrides Sub Write(buf() As Byte, len As Integer)
        SyncLock m_Sync
            For Each sender In m_Senders
                If SRTBase.m_E Then
                    sender.Write(buf, len)
                End If
            Next
        End SyncLock
    End Sub

    Public Overrides Sub SetDataEnabled(enabled As Boolean)
        MyBase.SetDataEnabled(enabled)

        Dim decoder = m_Decoder
        If decoder IsNot Nothing Then
            decoder.DataEnabled = enabled
        End If
    End Sub

    ''' <summary>
    ''' Receiving mode depends on the single decoder. Sending mode counts as connected if any sender
    ''' is; for example, two senders with one dropped still gives True.
    ''' </summary>
    Public Overrides Function IsConnected() As Boolean
        If m_Receiver Then
            Dim decoder = m_Decoder
            If decoder IsNot Nothing AndAlso decoder.IsConnected Then
                Return True
            Else
                Return False
            End If
        Else
            For Each sender In m_Senders
                If sender.IsConnected Then
                    Return True
                End If
            Next
            Return False
        End If
    End Function

    ''' <summary>
    ''' Does one accept step: it waits for a peer, records its address as m_LastDestination, then
    ''' hands the socket to a decoder or to a new sender.
    ''' </summary>
    Protected Sub ProcFunc()
        Dim r As Integer = 0

        Dim sinLen As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(SRT.sockaddr_in))
        Dim sin6Len As Integer = Runtime.InteropServices.Marshal.SizeOf(GetType(SRT.sockaddr_in6))
        ' The buffer is sized for the larger IPv6 address. The code relies on srt_accept rewriting
        ' socketSpecificLen with the actual address length, which then decides how the buffer is
        ' read.
        Dim socketSpecificLen = sin6Len
        Dim socketSpecificPtr = Runtime.InteropServices.Marshal.AllocHGlobal(socketSpecificLen)
        Try
            r = SRT.srt_accept(m_Socket, socketSpecificPtr, socketSpecificLen)
            If r <> -1 Then
                If socketSpecificLen = sin6Len Then
                    Dim sin6 As New SRT.sockaddr_in6
                    sin6 = Runtime.InteropServices.Marshal.PtrToStructure(socketSpecificPtr, GetType(SRT.sockaddr_in6))
                    m_LastDestination = SRT.CreateEndPointV6(sin6)
                ElseIf socketSpecificLen = sinLen Then
                    Dim sin As New SRT.sockaddr_in
                    sin = Runtime.InteropServices.Marshal.PtrToStructure(socketSpecificPtr, GetType(SRT.sockaddr_in))
                    m_LastDestination = SRT.CreateEndPointV4(sin)
                Else
                    ' A length matching neither structure means the address cannot be read, so the
                    ' accepted socket is closed and no link is kept.
                    VCLogging.WriteWarning("SRT.Listener.ReceiveInvalidBuffer: " & socketSpecificLen)
                    SRT.srt_close(r)
                    Return
                End If

                If m_Receiver Then
                    Dim oldDecoder As SRTDecoder
                    ' The new decoder is stored before the old one is disposed, all under
                    ' m_DecoderSync, so the ThreadException handler never closes a half-replaced
                    ' decoder. Because m_Decoder is WithEvents, assigning it moves the event
                    ' handlers over to the new decoder.
                    SyncLock m_DecoderSync
                        oldDecoder = m_Decoder
                        m_Decoder = New SRTDecoder(r, m_ReceiverDevice, m_SRTOptions.DecodeDelay, m_SRTOptions.AudioTrack)
                        m_Decoder.DataEnabled = m_DataEnabled

                        If oldDecoder IsNot Nothing Then
                            oldDecoder.Dispose()
                            oldDecoder = Nothing
                        End If
                    End SyncLock

                    VCLogging.WriteInfo("SRT.Listener.NewReceive: " & m_LastDestination.ToString)

                    Dim streamId = SRT.GetStreamID(r)
                    If Not String.IsNullOrEmpty(streamId) Then
                        VCLogging.WriteInfo("SRT.Listener.StreamID: " & streamId)
                    End If
                Else

                    SyncLock m_Sync
                        ' Rebuilds the array: connected senders are kept, dropped ones are
                        ' disposed, and the new peer is appended. For example, three senders with
                        ' one dropped become the two survivors plus the new one, three in all.
                        Dim senders As New List(Of SRTSend)
                        For Each sender In m_Senders
                            If sender.IsConnected Then
                                senders.Add(sender)
                            Else
                                sender.Dispose()
                                VCLogging.WriteInfo("SRT.Listener.CloseSend")
                            End If
                        Next
                        senders.Add(New SRTSend(r))
                        m_Senders = senders.ToArray
                    End SyncLock

                    VCLogging.WriteInfo("SRT.Listener.NewSend")
                End If

                OnConnected()
            ElseIf m_ListenThread.IsThreadExited Then
                Exit Sub
            End If
        Finally
            ' Runs on every path, including the early Return and exceptions, so the unmanaged
            ' address buffer is freed.
            Runtime.InteropServices.Marshal.FreeHGlobal(socketSpecificPtr)
        End Try

        Thread.Sleep(1000)
    End Sub

    Protected Overrides Sub DisposeInternal()
        ' The listening socket is closed before the thread is disposed, so a pending srt_accept
        ' can return and ProcFunc can see the thread exit.
        CloseSocket()

        If m_ListenThread IsNot Nothing Then
            m_ListenThread.Dispose()
            m_ListenThread = Nothing
        End If

        If m_Decoder IsNot Nothing Then
            m_Decoder.Dispose()
            m_Decoder = Nothing
        End If

        If m_Senders IsNot Nothing Then
            For Each sender In m_Senders
                If sender IsNot Nothing Then
                    sender.Dispose()
                End If
            Next
            m_Senders = {}
        End If

        MyBase.DisposeInternal()
    End Sub

    Private Sub m_ListenThread_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_ListenThread.ThreadException
        OnThreadException(e.Exception, "SRTListener.Thread")
    End Sub

    Private Sub m_Decoder_FrameArrived(sender As Object, e As FrameArrivedEventArgs) Handles m_Decoder.FrameArrived
        If SRTBase.m_E Then
            OnFrameArrived(e)
        End If
    End Sub

    Private Sub m_Decoder_SamplesArrived(sender As Object, e As SamplesArrivedEventArgs) Handles m_Decoder.SamplesArrived
        OnSamplesArrived(e)
    End Sub

    ''' <summary>
    ''' Reports the error, then closes the current decoder only if it has lost its connection. It
    ''' takes the same lock used when the decoder is replaced.
    ''' </summary>
    Private Sub m_Decoder_ThreadException(sender As Object, e As VCExceptionEventArgs) Handles m_Decoder.ThreadException
        OnThreadException(e.Exception, "SRTListener.DecodeThread")

        SyncLock m_DecoderSync
            If m_Decoder IsNot Nothing AndAlso Not m_Decoder.IsConnected Then
                m_Decoder.Close()
            End If
        End SyncLock
    End Sub

    Public Overrides Function GetCurrentVideoCodec() As TSCodec
        If m_Decoder IsNot Nothing Then
            Return m_Decoder.CurrentVideoCodec
        Else
            Return TSCodec.None
        End If
    End Function

    Private Sub m_Decoder_DataArrived(sender As Object, e As DataArrivedEventArgs) Handles m_Decoder.DataArrived
        OnDataArrived(e)
    End Sub

    Public Overrides Function GetLastDestination() As IPEndPoint
        Return m_LastDestination
    End Function

    ''' <summary>
    ''' Prefers the first connected sender and falls back to the first sender. Only with no senders
    ''' does it return the decoder, or Nothing if there is none.
    ''' </summary>
    Public Overrides Function GetSocket() As SRTBase
        SyncLock m_Sync
            Dim senders = m_Senders
            If senders IsNot Nothing AndAlso senders.Length > 0 Then
                For Each sender In senders
                    If sender.IsConnected Then
                        Return sender
                    End If
                Next
                Return senders(0)
            End If
        End SyncLock

        Dim decoder = m_Decoder
        If decoder IsNot Nothing Then
            Return decoder
        Else
            Return Nothing
        End If
    End Function
End Class
