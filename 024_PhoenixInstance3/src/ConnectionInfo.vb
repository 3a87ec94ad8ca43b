' Reads a blocking stats snapshot from a connection to report the remote end of its active audio
' and video transports, or to hand back each stream's receiver stats. Both methods swallow every
' exception, so on failure callers see only default or unchanged values. Each call fetches its own
' snapshot, so the two methods may see different states.
Imports VALMEBEX.IceLink

Friend Class ConnectionInfo
    Public Shared Function GetActiveConnections([Connection] As Connection) As String()
        Dim connInfo As New List(Of String)
        Try
            ' The defaults have two parts, while found addresses have three (IP, port, candidate
            ' type). Callers splitting on the colon must handle both shapes.
            Dim audioAddress As String = "0.0.0.0:0"
            Dim videoAddress As String = "0.0.0.0:0"
            If [Connection] IsNot Nothing Then
                ' WaitForResult blocks the caller until the stats are available.
                Dim connStats As ConnectionStats = [Connection].GetStats().WaitForResult()
                If connStats IsNot Nothing AndAlso connStats.AudioStream IsNot Nothing AndAlso connStats.AudioStream.Transport IsNot Nothing Then
                    Dim candPair As CandidatePairStats = connStats.AudioStream.Transport.ActiveCandidatePair
                    If candPair IsNot Nothing Then
                        Dim remoteCandId As String = candPair.RemoteCandidateId
                        ' The remote side of the active pair is looked up by its id, and a missing
                        ' candidate leaves the default in place.
                        Dim remoteCand As CandidateStats = connStats.AudioStream.Transport.GetRemoteCandidate(remoteCandId)
                        If remoteCand IsNot Nothing Then audioAddress = remoteCand.IPAddress & ":" & remoteCand.Port & ":" & remoteCand.Type.ToString
                    End If
                End If
                If connStats IsNot Nothing AndAlso connStats.VideoStream IsNot Nothing AndAlso connStats.VideoStream.Transport IsNot Nothing Then
                    Dim candPair As CandidatePairStats = connStats.VideoStream.Transport.ActiveCandidatePair
                    If candPair IsNot Nothing Then
                        Dim remoteCandId As String = candPair.RemoteCandidateId
                        Dim remoteCand As CandidateStats = connStats.VideoStream.Transport.GetRemoteCandidate(remoteCandId)
                        If remoteCand IsNot Nothing Then videoAddress = remoteCand.IPAddress & ":" & remoteCand.Port & ":" & remoteCand.Type.ToString
                    End If
                End If
            End If
            ' Both entries are added only after all stats are read. An exception anywhere
            ' above yields an empty array rather than two entries; a null stats result
            ' keeps the default entries.
            connInfo.Add(audioAddress)
            connInfo.Add(videoAddress)
        Catch ex As Exception

        End Try
        Return connInfo.ToArray()
    End Function
    ''' <summary>
    ''' The ByRef outputs are assigned only when the matching stream has a receiver. Otherwise they
    ''' keep whatever the caller passed in, so callers should initialise them.
    ''' </summary>
    Public Shared Sub GetReceiverStats([Connection] As Connection, ByRef video As MediaReceiverStats, ByRef audio As MediaReceiverStats)
        Try
            If [Connection] IsNot Nothing Then
                Dim connStats As ConnectionStats = [Connection].GetStats().WaitForResult()
                If connStats IsNot Nothing Then
                    ' Video is filled before audio, so an exception after the video assignment
                    ' leaves video set and audio unchanged.
                    Dim strm As MediaStreamStats = connStats.VideoStream
                    If strm IsNot Nothing Then
                        Dim receiver = strm.Receiver
                        If receiver IsNot Nothing Then video = receiver
                    End If

                    strm = connStats.AudioStream
                    If strm IsNot Nothing Then
                        Dim receiver = strm.Receiver
                        If receiver IsNot Nothing Then audio = receiver
                    End If
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub
End Class
