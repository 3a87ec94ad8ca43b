' Declares the native SRT library entry points, the option, log-level and statistics types they
' exchange, and helpers that connect .NET endpoints to the native socket API. Endpoints are
' converted to packed sockaddr_in or sockaddr_in6 structures, with ports byte-swapped through
' ConvertPort, before they go to bind, connect or rendezvous; CreateEndPointV4 and
' CreateEndPointV6 do the reverse. CreateInstance turns connection settings into an
' SRTConnectOptions and picks a caller or listener object. ConfigureOptions pushes encryption,
' stream ID, latency and buffer sizes onto a socket through srt_setsockflag, and throws on the
' first option the library rejects.
Imports System.Runtime.InteropServices

Public Class SRT

    ''' <summary>
    ''' Numbered implicitly from 0 (EMERG) to 7 (DEBUG), in syslog severity order. SetDebugLogging
    ''' passes the value straight to srt_setloglevel, so the members must keep this order.
    ''' </summary>
    Public Enum SRT_LOGLEVEL As Integer
        EMERG
        ALERT
        CRIT
        ''' <summary>
        ''' Bracketed because Err is already a name in Visual Basic.
        ''' </summary>
        [ERR]
        WARNING
        NOTICE
        INFO
        DEBUG
    End Enum

    ''' <summary>
    ''' Signature of the native log callback. The file, area and message arguments arrive as raw
    ''' pointers to native strings, which the handler must read itself. SetDebugLogging installs an
    ''' instance of it.
    ''' </summary>
    Public Delegate Sub SRT_LOG_HANDLER_FN(opaque As IntPtr, level As Integer, file As IntPtr, line As Integer, area As IntPtr, message As IntPtr)


    ''' <summary>
    ''' The values are the native option identifiers passed as optName, so each number must match
    ''' the library rather than simply follow the one before it. The values 10, 11, 37 and 39 are
    ''' not defined. SRTO_LATENCY and SRTO_TSBPDDELAY share 23, so ToString on that value may return
    ''' either name.
    ''' </summary>
    Public Enum SRT_SOCKOPT As Integer
        SRTO_MSS = 0
        SRTO_SNDSYN = 1
        SRTO_RCVSYN = 2
        SRTO_ISN = 3
        SRTO_FC = 4
        SRTO_SNDBUF = 5
        SRTO_RCVBUF = 6
        SRTO_LINGER = 7
        SRTO_UDP_SNDBUF = 8
        SRTO_UDP_RCVBUF = 9
        SRTO_RENDEZVOUS = 12
        SRTO_SNDTIMEO = 13
        SRTO_RCVTIMEO = 14
        SRTO_REUSEADDR = 15
        SRTO_MAXBW = 16
        SRTO_STATE = 17
        SRTO_EVENT = 18
        SRTO_SNDDATA = 19
        SRTO_RCVDATA = 20
        SRTO_SENDER = 21
        SRTO_TSBPDMODE = 22
        SRTO_LATENCY = 23
        SRTO_TSBPDDELAY = 23
        SRTO_INPUTBW = 24
        SRTO_OHEADBW = 25
        SRTO_PASSPHRASE = 26
        SRTO_PBKEYLEN = 27
        SRTO_KMSTATE = 28
        SRTO_IPTTL = 29
        SRTO_IPTOS = 30
        SRTO_TLPKTDROP = 31
        SRTO_SNDDROPDELAY = 32
        SRTO_NAKREPORT = 33
        SRTO_VERSION = 34
        SRTO_PEERVERSION = 35
        SRTO_CONNTIMEO = 36
        _DEPRECATED_SRTO_SNDPBKEYLEN = 38
        SRTO_SNDKMSTATE = 40
        SRTO_RCVKMSTATE = 41
        SRTO_LOSSMAXTTL = 42
        SRTO_RCVLATENCY = 43
        SRTO_PEERLATENCY = 44
        SRTO_MINVERSION = 45
        SRTO_STREAMID = 46
        SRTO_CONGESTION = 47
        SRTO_MESSAGEAPI = 48
        SRTO_PAYLOADSIZE = 49
        SRTO_TRANSTYPE = 50
        SRTO_KMREFRESHRATE = 51
        SRTO_KMPREANNOUNCE = 52
        SRTO_STRICTENC = 53
        SRTO_IPV6ONLY = 54
    End Enum

    ''' <summary>
    ''' srt_bistats fills this structure in place through a ByRef pointer, so the field order and
    ''' each field's width must mirror the native statistics structure. Adding, removing or retyping
    ''' a field shifts every field after it. Fields declared with Dim in a structure are public, and
    ''' without a StructLayout attribute Visual Basic's default sequential layout applies.
    ''' </summary>
    Public Structure SRT_TRACEBSTATS
        Dim msTimestamp As Long
        Dim pktSentTotal As Long
        Dim pktRecvTotal As Long
        Dim pktSendLossTotal As Integer
        Dim pktRcvLossTotal As Integer
        Dim pktRetransTotal As Integer
        Dim pktSentACKTotal As Integer
        Dim pktRecvACKTotal As Integer
        Dim pktSentNAKTotal As Integer
        Dim pktRecvNAKTotal As Integer
        Dim usSndDurationTotal As Long
        Dim pktSndDropTotal As Integer
        Dim pktRcvDropTotal As Integer
        Dim pktRcvUndecryptTotal As Integer
        Dim byteSentTotal As ULong
        Dim byteRecvTotal As ULong
        Dim byteRcvLossTotal As ULong
        Dim byteRetransTotal As ULong
        Dim byteSndDropTotal As ULong
        Dim byteRcvDropTotal As ULong
        Dim byteRcvUndecryptTotal As ULong
        Dim pktSent As Long
        Dim pktRecv As Long
        Dim pktSndLoss As Integer
        Dim pktRcvLoss As Integer
        Dim pktRetrans As Integer
        Dim pktRcvRetrans As Integer
        Dim pktSentACK As Integer
        Dim pktRecvACK As Integer
        Dim pktSentNak As Integer
        Dim pktRecvNAK As Integer
        Dim mbpsSendRate As Double
        Dim mbpsRecvRate As Double
        Dim usSndDuration As Long
        Dim pktReorderDistance As Integer
        Dim pktRcvAvgBelatedTime As Double
        Dim pktRcvBelated As Long
        Dim pktSndDrop As Integer
        Dim pktRcvDrop As Integer
        Dim pktRcvUndecrypt As Integer
        Dim byteSent As ULong
        Dim byteRecv As ULong
        Dim byteRcvLoss As ULong
        Dim byteRetrans As ULong
        Dim byteSndDrop As ULong
        Dim byteRcvDrop As ULong
        Dim byteRcvUndecrypt As ULong
        Dim usPktSndPeriod As Double
        Dim pktFlowWindow As Integer
        Dim pktCongestionWindow As Integer
        Dim pktFlightSize As Integer
        Dim msRTT As Double
        Dim mbpsBandwidth As Double
        Dim byteAvailSndBuf As Integer
        Dim byteAvailRcvBuf As Integer
        Dim mbpsMaxBW As Double
        Dim byteMSS As Integer
        Dim pktSndBuf As Integer
        Dim bytesSndBuf As Integer
        Dim msSndBuf As Integer
        Dim msSndTsbPdDelay As Integer
        Dim pktRcvBuf As Integer
        Dim byteRcvBuf As Integer
        Dim msRcvBuf As Integer
        Dim msRcvTsbPdDelay As Integer
        Dim pktSndFilterExtraTotal As Integer
        Dim pktRcvFilterExtraTotal As Integer
        Dim pktRcvFilterSupplyTotal As Integer
        Dim pktRcvFilterLossTotal As Integer
        Dim pktSndFilterExtra As Integer
        Dim pktRcvFilterExtra As Integer
        Dim pktRcvFilterSupply As Integer
        Dim pktRcvFilterLoss As Integer
        Dim pktReorderTolerance As Integer
        Dim pktSentUniqueTotal As Long
        Dim pktRecvUniqueTotal As Long
        Dim byteSentUniqueTotal As ULong
        Dim byteRecvUniqueTotal As ULong
        Dim pktSentUnique As Long
        Dim pktRecvUnique As Long
        Dim byteSentUnique As ULong
        Dim byteRecvUnique As ULong
    End Structure

#Region "Native Imports"
    Public Const DLL_PATH As String = "srt.dll"
    Public Const AF_INET As Integer = 2
    ''' <summary>
    ''' 23 is the Winsock value for IPv6; CreateSocketAddressV6 writes it into sin6_family.
    ''' </summary>
    Public Const AF_INET6 As Integer = 23
    Public Const SOCK_DGRAM As Integer = 2
    Public Const PACKET_SIZE As Integer = 1316
    Public Const TS_TIME_BASE As Integer = 90000
    ''' <summary>
    ''' The largest 33-bit value, 8589934591. The ^ operator yields a Double, which the constant
    ''' converts back to Long.
    ''' </summary>
    Public Const TS_PTS_MAX_VALUE As Long = (2 ^ 33) - 1
    Public Const NS_TIME_BASE As Integer = 10000000 ' 100 Nanoseconds
    ''' <summary>
    ''' Untyped, so the constant is an Integer, matching the Integer results of the native calls.
    ''' </summary>
    Public Const SRT_ERROR = (-1)

    ''' <summary>
    ''' Must be paired with srt_cleanup. SRTBase counts instances under a lock, so only its first
    ''' instance calls this and only its last calls cleanup.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_startup() As Integer : End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_cleanup() As Integer : End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_create_socket() As Integer : End Function

    ''' <summary>
    ''' Pack:=1 with four single bytes gives exactly 4 bytes, in network order, with s_b1 holding
    ''' the first octet.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure in_addr
        Public s_b1 As Byte
        Public s_b2 As Byte
        Public s_b3 As Byte
        Public s_b4 As Byte
    End Structure

    ''' <summary>
    ''' 2 + 2 + 4 + 8 bytes make the 16-byte native sockaddr_in. The two Integers only pad the last
    ''' 8 bytes, and CreateSocketAddressV4 leaves them zero.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure sockaddr_in
        Public sin_family As Short
        Public sin_port As UShort
        Public sin_addr As in_addr
        Public sin_zero0123 As Integer
        Public sin_zero4567 As Integer
    End Structure

    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure in6_addr
        Public s_b1 As Byte
        Public s_b2 As Byte
        Public s_b3 As Byte
        Public s_b4 As Byte
        Public s_b5 As Byte
        Public s_b6 As Byte
        Public s_b7 As Byte
        Public s_b8 As Byte
        Public s_b9 As Byte
        Public s_b10 As Byte
        Public s_b11 As Byte
        Public s_b12 As Byte
        Public s_b13 As Byte
        Public s_b14 As Byte
        Public s_b15 As Byte
        Public s_b16 As Byte
    End Structure

    ''' <summary>
    ''' 2 + 2 + 4 + 16 + 4 bytes give 28 bytes, the size of the native sockaddr_in6.
    ''' </summary>
    <Runtime.InteropServices.StructLayout(Runtime.InteropServices.LayoutKind.Sequential, Pack:=1)>
    Public Structure sockaddr_in6
        Public sin6_family As Short
        Public sin6_port As UShort
        Public sin6_flowinfo As UInteger
        Public sin6_addr As in6_addr
        Public sin6_scope_id As UInteger
    End Structure

    ''' <summary>
    ''' The sockaddr_in and sockaddr_in6 overloads let the marshaler pass a pointer to either
    ''' structure. namelen must be the size of the structure actually passed.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_bind(socket As Integer,
                             ByRef sockaddr As sockaddr_in,
                             namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_bind(socket As Integer,
                             ByRef sockaddr As sockaddr_in6,
                             namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_close(sock As Integer) As Integer : End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_listen(sock As Integer,
                               backlog As Integer) As Integer
    End Function

    ''' <summary>
    ''' namelen is ByRef so the library can report how many bytes of the peer address it wrote.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_accept(sock As Integer,
                               ByRef sockaddr As sockaddr_in,
                               ByRef namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_accept(sock As Integer,
                               ByRef sockaddr As sockaddr_in6,
                               ByRef namelen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Takes a raw pointer, for callers that supply their own address buffer instead of a typed
    ''' structure.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_accept(sock As Integer,
                               sockaddr As IntPtr,
                               ByRef namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_connect(sock As Integer,
                                ByRef sockaddr As sockaddr_in,
                                namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_connect(sock As Integer,
                               ByRef sockaddr As sockaddr_in6,
                               namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_rendezvous(sock As Integer,
                                   ByRef local_name As sockaddr_in,
                                   local_namelen As Integer,
                                   ByRef remote_name As sockaddr_in,
                                   remote_namelen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_rendezvous(sock As Integer,
                                   ByRef local_name As sockaddr_in6,
                                   local_namelen As Integer,
                                   ByRef remote_name As sockaddr_in6,
                                   remote_namelen As Integer) As Integer
    End Function


    ''' <summary>
    ''' This IntPtr overload sends from native memory. The array overload below sends bufLen bytes
    ''' from a managed Byte array.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_send(sock As Integer,
                             buf As IntPtr,
                             bufLen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_send(sock As Integer,
                        <MarshalAs(UnmanagedType.LPArray)> buf() As Byte,
                        bufLen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_recv(sock As Integer,
                             buf As IntPtr,
                             bufLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Out makes the marshaler carry the received bytes back into the managed array.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_recv(sock As Integer,
                        <Out, MarshalAs(UnmanagedType.LPArray)> buf() As Byte,
                       bufLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Used for integer-valued options: ByRef passes the address of optval, and optLen is its size
    ''' of 4 bytes. The IntPtr overload below carries strings and other buffers.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_setsockflag(socket As Integer,
                                           optName As SRT_SOCKOPT,
                                           ByRef optval As Integer,
                                           optLen As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function srt_setsockflag(socket As Integer,
                                           optName As SRT_SOCKOPT,
                                           optval As IntPtr,
                                           optLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' optLen works both ways: the caller passes the buffer capacity, and the library replaces it
    ''' with the number of bytes it stored, as GetStreamID relies on.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_getsockflag(socket As Integer,
                                           optName As SRT_SOCKOPT,
                                           optval As IntPtr,
                                           ByRef optLen As Integer) As Integer
    End Function

    ''' <summary>
    ''' Declared as IntPtr rather than String so the marshaler does not try to free the library's
    ''' own string after the call.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_getlasterror_str() As IntPtr : End Function

    <DllImport(DLL_PATH)>
    Public Shared Sub srt_setloglevel(ll As Integer) : End Sub

    <DllImport(DLL_PATH)>
    Public Shared Sub srt_setloghandler(opaque As IntPtr,
                                        handler As IntPtr) : End Sub

    ''' <summary>
    ''' clear and instantaneous are passed as 0 or 1; GetStatistics in SRTBase converts its Boolean
    ''' arguments to these values.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function srt_bistats(socket As Integer,
                                       ByRef perf As SRT_TRACEBSTATS,
                                       clear As Integer,
                                       instantaneous As Integer) As Integer : End Function

#End Region

    ''' <summary>
    ''' Swaps the two bytes of a 16-bit value, so on a little-endian machine the same call converts
    ''' a host-order port to network order and back again. For example, 9000 is 0x2328, stored as 28
    ''' 23; reversed, it reads 0x2823, which is 10275.
    ''' </summary>
    Public Shared Function ConvertPort(port As UShort) As UShort
        Dim bytes = BitConverter.GetBytes(port)
        Array.Reverse(bytes)
        Return BitConverter.ToUInt16(bytes, 0)
    End Function

    ''' <summary>
    ''' Copies the settings into an SRTConnectOptions and then chooses the class. Caller and
    ''' Rendezvous both build an SRTCaller aimed at dst, and Rendezvous differs only by setting the
    ''' Rendezvous flag. Listener builds an SRTListener on src from Options alone, so dst is not
    ''' used in that case. Any other type throws VCException.
    ''' </summary>
    Public Shared Function CreateInstance(type As SRTConnectionType,
                                          src As Net.IPEndPoint,
                                          dst As Net.IPEndPoint,
                                          latencyMs As Integer,
                                          passphrase As String,
                                          keyLengthBytes As Integer,
                                          streamID As String,
                                          receiver As Boolean,
                                          decodeDelay As Long,
                                          audioTrack As Integer,
                                          Optional receiverDevice As VCDevice = Nothing) As SRTSendReceive

        Dim oConnect As New SRTConnectOptions
        oConnect.LocalEndPoint = src
        oConnect.Options.Latency = latencyMs
        oConnect.Options.Passphrase = passphrase
        oConnect.Options.DecodeDelay = decodeDelay
        oConnect.Options.KeyLengthBytes = keyLengthBytes
        oConnect.Options.StreamID = streamID
        oConnect.Options.AudioTrack = audioTrack

        Select Case type
            Case SRTConnectionType.Caller
                Return New SRTCaller(dst, oConnect, receiver, receiverDevice)
            Case SRTConnectionType.Listener
                Return New SRTListener(src, oConnect.Options, receiver, receiverDevice)
            Case SRTConnectionType.Rendezvous
                oConnect.Flags = SRTConnectFlags.Rendezvous
                Return New SRTCaller(dst, oConnect, receiver, receiverDevice)
            Case Else
                Throw New VCException("SRT Output Type not supported")
        End Select

    End Function

    Public Shared Function CreateSocketAddressV4(ip As Net.IPEndPoint) As sockaddr_in

        Dim ret As New sockaddr_in
        ret.sin_family = AF_INET
        ret.sin_port = ConvertPort(ip.Port)

        Dim ipbytes = ip.Address.GetAddressBytes()
        ret.sin_addr.s_b4 = ipbytes(3)
        ret.sin_addr.s_b3 = ipbytes(2)
        ret.sin_addr.s_b2 = ipbytes(1)
        ret.sin_addr.s_b1 = ipbytes(0)
        Return ret

    End Function

    ''' <summary>
    ''' Rebuilds the dotted address text from the four octets and parses it, then swaps the port
    ''' back to host order. For example, octets 10, 0, 0, 5 give the text 10.0.0.5.
    ''' </summary>
    Public Shared Function CreateEndPointV4(src As sockaddr_in) As Net.IPEndPoint

        Dim ipstr = src.sin_addr.s_b1 & "." &
            src.sin_addr.s_b2 & "." &
            src.sin_addr.s_b3 & "." &
            src.sin_addr.s_b4

        Dim port = ConvertPort(src.sin_port)

        Return New Net.IPEndPoint(Net.IPAddress.Parse(ipstr), port)

    End Function

    ''' <summary>
    ''' Expects a 16-byte IPv6 address; a 4-byte IPv4 address raises an index error at ipbytes(4).
    ''' The bytes are copied in network order, and sin6_flowinfo and sin6_scope_id are left zero.
    ''' </summary>
    Public Shared Function CreateSocketAddressV6(ip As Net.IPEndPoint) As sockaddr_in6

        Dim ret As New sockaddr_in6
        ret.sin6_family = AF_INET6
        ret.sin6_port = ConvertPort(ip.Port)
        Dim ipbytes = ip.Address.GetAddressBytes()
        ret.sin6_addr.s_b1 = ipbytes(0)
        ret.sin6_addr.s_b2 = ipbytes(1)
        ret.sin6_addr.s_b3 = ipbytes(2)
        ret.sin6_addr.s_b4 = ipbytes(3)
        ret.sin6_addr.s_b5 = ipbytes(4)
        ret.sin6_addr.s_b6 = ipbytes(5)
        ret.sin6_addr.s_b7 = ipbytes(6)
        ret.sin6_addr.s_b8 = ipbytes(7)
        ret.sin6_addr.s_b9 = ipbytes(8)
        ret.sin6_addr.s_b10 = ipbytes(9)
        ret.sin6_addr.s_b11 = ipbytes(10)
        ret.sin6_addr.s_b12 = ipbytes(11)
        ret.sin6_addr.s_b13 = ipbytes(12)
        ret.sin6_addr.s_b14 = ipbytes(13)
        ret.sin6_addr.s_b15 = ipbytes(14)
        ret.sin6_addr.s_b16 = ipbytes(15)
        Return ret

    End Function

    ''' <summary>
    ''' Reverses CreateSocketAddressV6: the 16 address bytes are copied in order into a new
    ''' IPAddress, and the port is swapped back. Flow info and scope id are not read.
    ''' </summary>
    Public Shared Function CreateEndPointV6(src As sockaddr_in6) As Net.IPEndPoint

        Dim ipbytes(15) As Byte

        ipbytes(0) = src.sin6_addr.s_b1
        ipbytes(1) = src.sin6_addr.s_b2
        ipbytes(2) = src.sin6_addr.s_b3
        ipbytes(3) = src.sin6_addr.s_b4
        ipbytes(4) = src.sin6_addr.s_b5
        ipbytes(5) = src.sin6_addr.s_b6
        ipbytes(6) = src.sin6_addr.s_b7
        ipbytes(7) = src.sin6_addr.s_b8
        ipbytes(8) = src.sin6_addr.s_b9
        ipbytes(9) = src.sin6_addr.s_b10
        ipbytes(10) = src.sin6_addr.s_b11
        ipbytes(11) = src.sin6_addr.s_b12
        ipbytes(12) = src.sin6_addr.s_b13
        ipbytes(13) = src.sin6_addr.s_b14
        ipbytes(14) = src.sin6_addr.s_b15
        ipbytes(15) = src.sin6_addr.s_b16

        Dim port = ConvertPort(src.sin6_port)

        Dim ret As New Net.IPEndPoint(New Net.IPAddress(ipbytes), port)
        Return ret


    End Function

    ''' <summary>
    ''' Sets the native log level, then installs d as the log callback, or removes the callback when
    ''' d is Nothing. The opaque argument is always IntPtr.Zero. The function pointer does not keep
    ''' d alive, so the caller must hold a reference to d for as long as it is installed.
    ''' </summary>
    Public Shared Sub SetDebugLogging(loglevel As SRT_LOGLEVEL,
                                      d As SRT_LOG_HANDLER_FN)
        srt_setloglevel(loglevel)
        If Not d Is Nothing Then
            srt_setloghandler(IntPtr.Zero, Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(d))
        Else
            srt_setloghandler(IntPtr.Zero, IntPtr.Zero)
        End If
    End Sub

    ''' <summary>
    ''' Applies the options to socket sck in this order: key length and passphrase, stream ID,
    ''' latency, then send and receive buffer sizes. A native rejection throws VCException at once,
    ''' leaving any later options unset. Empty strings and a latency of zero or less are skipped, so
    ''' the library keeps its own values for them.
    ''' </summary>
    Public Shared Sub ConfigureOptions(sck As Integer,
                                            o As SRTOptions)

        Dim avgLatencyFrameCount As Integer

        If Not String.IsNullOrEmpty(o.Passphrase) Then
            ' Used when KeyLengthBytes is zero or negative. Len of an Integer is 4, which becomes
            ' the optLen passed with the value.
            Dim keyLengthBytes As Integer = 32 'SRTO_PBKEYLEN
            If o.KeyLengthBytes > 0 Then
                keyLengthBytes = o.KeyLengthBytes
            End If
            Dim resultKeyLengthBytes = SRT.srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_PBKEYLEN, keyLengthBytes, Len(keyLengthBytes))
            If resultKeyLengthBytes <> 0 Then
                Throw New VCException("Could not set SRT Key Length")
            End If

            ' The passphrase becomes a null-terminated ANSI buffer. The loop counts bytes up to
            ' the terminator, so the length given to SRTO_PASSPHRASE excludes the terminator and
            ' is the ANSI byte count, not the character count.
            Dim passPhrasePtr As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(o.Passphrase)

            Dim passPhraseByteCount As Integer = 0
            Do While Runtime.InteropServices.Marshal.ReadByte(passPhrasePtr, passPhraseByteCount) <> 0
                passPhraseByteCount += 1
            Loop

            Dim resultPassPhrase = SRT.srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_PASSPHRASE, passPhrasePtr, passPhraseByteCount)
            ' Freed right after the call and before the result is checked, so the buffer is
            ' released whether or not the library accepted the option.
            Runtime.InteropServices.Marshal.FreeHGlobal(passPhrasePtr)

            If resultPassPhrase <> 0 Then
                Throw New VCException("Could not set SRT PassPhrase")
            End If

            ' Only the key length and the passphrase's character count are logged, not the
            ' passphrase itself.
            VCLogging.WriteInfo("SRT.EncryptionSet: " & keyLengthBytes & "," & o.Passphrase.Length)
        End If

        If Not String.IsNullOrEmpty(o.StreamID) Then
            SetStreamID(sck, o.StreamID)
        End If

        If o.Latency > 0 Then
            Dim resultLatency = SRT.srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_LATENCY, o.Latency, Len(o.Latency))
            If resultLatency <> 0 Then
                Throw New VCException("Could not set SRT Latency")
            End If
        End If

        ' Latency divided by 1000 is a Double, which is converted to Integer with
        ' round-half-to-even. So 2500 ms gives 2, 1500 ms gives 2, and 400 ms gives 0. A result of
        ' 0, like any latency of zero or less, is raised to 1 below.
        avgLatencyFrameCount = o.Latency / 1000
        If avgLatencyFrameCount <= 0 Then
            avgLatencyFrameCount = 1
        End If


        ' A zero size is replaced by 5390336 times that count and written back into o; with 2500
        ' ms latency, both buffers become 10780672. A negative size is left unchanged and, because
        ' of the checks below, is never sent to the library.
        If o.SendBuffer = 0 Then
            o.SendBuffer = 5390336 * avgLatencyFrameCount
        End If

        If o.ReceiveBuffer = 0 Then
            o.ReceiveBuffer = 5390336 * avgLatencyFrameCount
        End If

        If o.SendBuffer > 0 Then
            Dim snd = srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_SNDBUF, o.SendBuffer, Len(o.SendBuffer))
            If snd <> 0 Then
                Throw New VCException("Could not set SRT Send Buffer")
            End If
        End If

        If o.ReceiveBuffer > 0 Then
            Dim snd = srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_RCVBUF, o.ReceiveBuffer, Len(o.ReceiveBuffer))
            If snd <> 0 Then
                Throw New VCException("Could not set SRT Receive Buffer")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends the stream ID as raw UTF-8 bytes with an explicit length and no terminator. The bytes
    ''' go through unmanaged memory, which the Finally block frees even when the option is rejected
    ''' and VCException is thrown.
    ''' </summary>
    Public Shared Sub SetStreamID(sck As Integer, streamID As String)
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(streamID)
        Dim bytesPointer As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(bytes.Length)
        Try
            Runtime.InteropServices.Marshal.Copy(bytes, 0, bytesPointer, bytes.Length)
            Dim err = srt_setsockflag(sck, SRT.SRT_SOCKOPT.SRTO_STREAMID, bytesPointer, bytes.Length)
            If err <> 0 Then
                Throw New VCException("Could Not set SRT StreamID")
            End If
            VCLogging.WriteInfo("SRT.StreamIDSet: " & streamID)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(bytesPointer)
        End Try
    End Sub

    ''' <summary>
    ''' Offers a 65536-byte unmanaged buffer, and srt_getsockflag replaces len with the number of
    ''' bytes it stored. An error or an empty stream ID returns Nothing; otherwise exactly len bytes
    ''' are decoded as UTF-8. Finally frees the buffer on every path.
    ''' </summary>
    Public Shared Function GetStreamID(sck As Integer) As String
        Dim len As Integer = 65536
        Dim strPointer As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(len)
        Try
            Dim err = srt_getsockflag(sck, SRT.SRT_SOCKOPT.SRTO_STREAMID, strPointer, len)
            If err <> 0 OrElse len <= 0 Then
                Return Nothing
            End If
            Dim buf(len - 1) As Byte
            Runtime.InteropServices.Marshal.Copy(strPointer, buf, 0, buf.Length)
            Return System.Text.Encoding.UTF8.GetString(buf)
        Finally
            Runtime.InteropServices.Marshal.FreeHGlobal(strPointer)
        End Try

    End Function

End Class
