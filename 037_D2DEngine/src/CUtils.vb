Imports System.Security.Cryptography

''' <summary>
''' Integrity value of this library: the first 8 bytes of the SHA-256 of its own file.
''' </summary>
Friend Class CUtils

    Public Shared Function CalcO() As ULong
        Dim path As String = GetType(CUtils).Assembly.Location
        Dim data() As Byte = New Byte() {}
        If IO.File.Exists(path) Then data = IO.File.ReadAllBytes(path)
        Using sha As SHA256 = SHA256.Create()
            Return BitConverter.ToUInt64(sha.ComputeHash(data), 0)
        End Using
    End Function

End Class
