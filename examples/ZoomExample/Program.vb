Imports norviRia

' Does the host's part of the meeting integration: starts the node program through a ZoomInstanceClient,
' prints its events, subscribes to each user's video, and stops the meeting when Enter is pressed.
' Arguments: <node exe> <meeting number> <password> <display name> [jwt] [zak] [sdk path]
Module Program
    Private WithEvents m_Client As ZoomInstanceClient

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("ZoomExample <node exe> <meeting number> <password> <display name> [jwt] [zak] [sdk path]")
            Return 1
        End If
        Dim arg = Function(i As Integer) If(args.Length > i, args(i), "")
        Try
            m_Client = New ZoomInstanceClient(args(0), ULong.Parse(args(1)), args(2), args(3), arg(4), arg(5), True, False, False, arg(6))
        Catch ex As Exception
            ' The pipe to the node is a Windows named pipe in message mode.
            Console.WriteLine("Stopped: " & ex.Message)
            Return 1
        End Try
        Console.ReadLine()
        m_Client.StopMeeting()
        m_Client.Dispose()
        Return 0
    End Function

    Private Sub m_Client_MeetingStarted(sender As Object, e As EventArgs) Handles m_Client.MeetingStarted
        Console.WriteLine("MeetingStarted")
    End Sub

    Private Sub m_Client_MeetingEnded(sender As Object, e As EventArgs) Handles m_Client.MeetingEnded
        Console.WriteLine("MeetingEnded")
    End Sub

    Private Sub m_Client_UserJoined(sender As Object, e As ZoomUserEventArgs) Handles m_Client.UserJoined
        Console.WriteLine("UserJoined {0} {1}", e.UserId, e.UserName)
        m_Client.SubscribeVideo(e.UserId, ZoomResolution.ZoomSDKResolution_720P, ZoomDataType.Video)
    End Sub

    Private Sub m_Client_UserLeft(sender As Object, e As ZoomMeetingEventArgs) Handles m_Client.UserLeft
        Console.WriteLine("UserLeft {0}", e.UserId)
    End Sub

    Private Sub m_Client_VideoReceived(sender As Object, e As ZoomVideoEventArgs) Handles m_Client.VideoReceived
        Console.WriteLine("Video {0} {1}x{2}", e.UserId, e.Width, e.Height)
    End Sub

    Private Sub m_Client_InstanceException(sender As Object, e As ZoomExceptionEventArgs) Handles m_Client.InstanceException
        Console.WriteLine("Exception {0}: {1}", e.Exception.ZoomSource, e.Exception.Message)
    End Sub
End Module
