''' <summary>
''' Orders audio streams by ascending Index when a list of SRTAudioStream is sorted.
''' </summary>
Public Class SRTAudioStreamSorter
    Implements Generic.IComparer(Of SRTAudioStream)

    Public Function Compare(x As SRTAudioStream, y As SRTAudioStream) As Integer Implements IComparer(Of SRTAudioStream).Compare
        If x.Index > y.Index Then
            Return 1
        ElseIf x.Index < y.Index Then
            Return -1
        Else
            Return 0
        End If
    End Function
End Class
