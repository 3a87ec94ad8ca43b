' Fetches a list of server entries from a web service and returns each non-empty line of the
' response as one entry.
Imports System.IO
Imports System.Collections.Generic

Public Class WebRTCServer
    Public Server As String
    Public Username As String
    Public Password As String

    ''' <summary>
    ''' The key is appended to the query string unchanged. Any failure in the download or the
    ''' reading is rethrown as a WebRTCException, so callers get either the full list or an
    ''' exception. An empty response yields an empty array.
    ''' </summary>
    Public Shared Function GetServers(key As String) As String()
        Dim l As New List(Of String)
        Dim s As String

        Try
            Dim w As New WebClientTimeout(8000)
            s = w.DownloadString("https://calls.example/turn.ashx?Array=1&Key=" & key)

            Using r As New StringReader(s)
                While True
                    Dim ll As String = r.ReadLine
                    If ll Is Nothing Then
                        Exit While
                    End If

                    If String.IsNullOrEmpty(ll) Then
                        Continue While
                    End If

                    l.Add(ll)
                End While
            End Using
        Catch ex As Exception
            Throw New WebRTCException("Could not connect to calneRel Call server")
        End Try

        Return l.ToArray
    End Function
End Class
