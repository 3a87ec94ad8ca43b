''' <summary>
''' Holds a slice of a byte buffer given by Index and Length, plus two timing values. Clone copies
''' the fields but shares the same Data array, so writes through either copy show in both.
''' </summary>
Public Class WebRTCData
    Public Data() As Byte
    Public Index As Integer
    Public Length As Integer

    Public Timestamp As Long
    Public Clock As Long

    Public Function Clone() As WebRTCData
        Dim ret = New WebRTCData

        ret.Data = Me.Data
        ret.Index = Me.Index
        ret.Length = Me.Length
        ret.Timestamp = Me.Timestamp
        ret.Clock = Me.Clock

        Return ret

    End Function
End Class
