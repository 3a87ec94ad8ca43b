''' <summary>
''' Integrity value of this library.
''' </summary>
Public Class CUtils
    ''' <summary>
    ''' The first eight bytes of the SHA-256 hash of the strong-name public key this assembly is
    ''' signed with.
    ''' </summary>
    Public Shared Function CalcO() As ULong
        Dim key = Reflection.Assembly.GetExecutingAssembly.GetName.GetPublicKey
        Using sha = Security.Cryptography.SHA256.Create
            Return BitConverter.ToUInt64(sha.ComputeHash(If(key, New Byte() {})), 0)
        End Using
    End Function
End Class
