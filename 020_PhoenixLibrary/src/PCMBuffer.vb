''' <summary>
''' Decoded PCM bytes, plus how many of them are valid.
''' </summary>
Public Class PCMBuffer
    Public Data() As Byte
    Public Length As Integer
    Public Sub New(ByVal b() As Byte, ByVal len As Integer)
        Data = b
        Length = len
    End Sub
End Class
