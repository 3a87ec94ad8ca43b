''' <summary>
''' Creates num MFFrame objects, each with its own freshly allocated memory buffer of len bytes, and
''' gives them to VCFramePool. A num of zero or less yields an empty pool.
''' </summary>
Public Class MFFramePool
    Inherits VCFramePool
    Public Sub New(len As Integer, num As Integer, info As VCVideoInfo)
        MyBase.New(CreateFrames(len, num, info))
    End Sub

    Private Shared Function CreateFrames(len As Integer, num As Integer, info As VCVideoInfo) As MFFrame()
        Dim lst As New List(Of MFFrame)
        For i As Integer = 0 To num - 1
            Dim pFrame As New MFFrame(len, info)
            lst.Add(pFrame)
        Next

        Return lst.ToArray()
    End Function
End Class
