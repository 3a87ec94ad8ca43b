' Does the host's part for the media library: an SRT listener and caller on 127.0.0.1, and an ADTS header round trip.
Imports System.Net
Imports zaldeTix

Module Program
    ''' <summary>
    ''' MediaExample [port]: the listener binds 127.0.0.1:port (default 9000) and the caller dials it.
    ''' </summary>
    Function Main(args As String()) As Integer
        Dim port As Integer = 9000
        ' Integer.Parse throws on a non-numeric port, which ends the program.
        If args.Length > 0 Then port = Integer.Parse(args(0))

        ' An ADTS header is 7 bytes, or 9 with CRC, so hdr has room for either; only the first 7
        ' are printed.
        Dim hdr(8) As Byte
        ' Writes a header for a 512-byte AAC-LC frame, 48 kHz stereo; the reader's values are
        ' printed next to the bytes so the round trip can be compared.
        Call New ADTSWriter(MPEG4AudioObjectType.AACLC, 48000, 2).WriteHeader(hdr, 512)
        Dim r As New ADTSReader
        r.ReadHeader(hdr)
        Console.WriteLine("ADTS: " & BitConverter.ToString(hdr, 0, 7) & " -> " & r.Type.ToString & "," & r.SampleRate & "," & r.Channels & "," & r.FrameLength)

        Dim ep As New IPEndPoint(IPAddress.Loopback, port)
        Using listener = SRT.CreateInstance(SRTConnectionType.Listener, ep, Nothing, 120, Nothing, 0, Nothing, False, 0, 0)
            ' The caller binds any local address on a port chosen by the system (port 0) and dials
            ' ep.
            Using caller = SRT.CreateInstance(SRTConnectionType.Caller, New IPEndPoint(IPAddress.Any, 0), ep, 120, Nothing, 0, Nothing, False, 0, 0)
                ' Waits at most 20 × 250 ms = 5 s for both ends to report connected.
                For i As Integer = 1 To 20
                    If caller.IsConnected AndAlso listener.IsConnected Then Exit For
                    Threading.Thread.Sleep(250)
                Next
                Console.WriteLine("SRT listener " & ep.ToString & " connected: " & listener.IsConnected)
                Console.WriteLine("SRT caller -> " & caller.GetLastDestination.ToString & " connected: " & caller.IsConnected)
                ' Sends one zero-filled packet of PACKET_SIZE bytes; the 200 ms sleep leaves time
                ' for it to show in the statistics.
                caller.Write(New Byte(SRT.PACKET_SIZE - 1) {}, SRT.PACKET_SIZE)
                Threading.Thread.Sleep(200)
                Console.WriteLine("SRT packets sent: " & caller.GetSocket.GetStatistics(False, False).pktSentTotal)
                ' The exit code is 0 only when both ends are still connected.
                Return If(caller.IsConnected AndAlso listener.IsConnected, 0, 1)
            End Using
        End Using
    End Function
End Module
