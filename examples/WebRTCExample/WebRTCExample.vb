' Example of the host's part of the WebRTC session library: session key, server list, instance and session.
Module WebRTCExample

    Function Main(args() As String) As Integer
        ' Missing arguments become empty strings: the first is the auth value and the second a
        ' fallback session key.
        Dim szAuth As String = If(args.Length > 0, args(0), "")
        Dim szKey As String = If(args.Length > 1, args(1), "")

        Try
            ' The key from the command line is replaced by the created one. It is used only if
            ' CreateServerKey throws.
            szKey = WebRTCSession.CreateServerKey(szAuth)
            Console.WriteLine("Session key: " & szKey)
        Catch ex As Exception
            Console.WriteLine("CreateServerKey: " & ex.Message)
        End Try

        ' Each line of the call server's list is taken as one server's address.
        Dim servers As New List(Of WebRTCServer)
        Try
            ' If GetServers throws, the servers already added are kept and the instance is still
            ' created with that list, possibly an empty one.
            For Each szLine As String In WebRTCServer.GetServers(szKey)
                servers.Add(New WebRTCServer With {.Server = szLine})
                Console.WriteLine("Server: " & szLine)
            Next
        Catch ex As Exception
            Console.WriteLine("GetServers: " & ex.Message)
        End Try

        Dim instance As IceLink3Instance
        Try
            instance = New IceLink3Instance(New WebRTCServerProviderImpl(servers.ToArray()), False, "VP8", False)
            Console.WriteLine("Instance: " & instance.CodecName)
        Catch ex As Exception
            Console.WriteLine("IceLink3Instance: " & ex.Message)
            ' Only a failure to create the instance ends the program with 1. The earlier failures
            ' are just logged.
            Return 1
        End Try

        Using session As New WebRTCSession(szKey, szAuth, instance, "WebRTCExample")
            AddHandler session.Connected, Sub(s, e) Console.WriteLine("Connected")
            AddHandler session.Disconnected, Sub(s, e) Console.WriteLine("Disconnected")
            AddHandler session.TextArrived, Sub(s, e) Console.WriteLine(e.Type & ": " & e.Text)
            AddHandler session.LogArrived, Sub(s, e) Console.WriteLine(e.Type & ": " & e.Text)
            instance.Connect()
            ' The handlers print whatever arrives during these 10 seconds. End Using then disposes
            ' the session.
            Thread.Sleep(10000)
        End Using
        Return 0
    End Function

End Module
