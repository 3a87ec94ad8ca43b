''' <summary>
''' Holds a byte buffer with a length, offset and timestamp; New(len) allocates exactly len bytes.
''' </summary>
Public Class VCData
    Public Data() As Byte
    Public DataLength As Integer
    Public DataOffset As Integer
    Public Timestamp As Long

    Public Sub New(ByVal len As Integer)
        ReDim Data(len - 1)
        DataLength = len
    End Sub
    Public Sub New()
    End Sub

End Class
