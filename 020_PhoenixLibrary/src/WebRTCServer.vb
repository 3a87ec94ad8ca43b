' Fetches the list of relay/STUN server entries from a web service and returns one entry per
' non-empty response line.
Imports System.IO

Public Class WebRTCServer
    Public Server As String
    Public Username As String
    Public Password As String

    Public Shared Function GetServers(ByVal key As String) As String()
        Dim list As New List(Of String)

        Try
            ' Return array of servers
            Dim s As String
            ' Download times out after 8000.
            Dim t As WebClientTimeout = New WebClientTimeout(8000)
            s = t.DownloadString("https://calls.example/turn.ashx?STUN=1&Array=1&Key=" + key)

            ' -- Get the array
            Using s2 As New StringReader(s)
                ' Reads until ReadLine returns Nothing at the end of the text, skipping blank
                ' lines.
                Do
                    Dim line As String = s2.ReadLine
                    If line Is Nothing Then
                        Exit Do
                    End If
                    If String.IsNullOrEmpty(line) = False Then
                        list.Add(line)
                    End If
                Loop
            End Using
        Catch ex As Exception
            ' Any failure, including a timeout, is rethrown as a WebRTCException and the original
            ' exception is dropped.
            Throw New WebRTCException("Could not connect to calneRel Call server")
        End Try

        Return list.ToArray
    End Function
End Class
