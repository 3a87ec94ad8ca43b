' Uses reflection to reach a stream's non-public RtpTransport getter and the _FirstSendTicks field
' declared on the transport's base type, to read or overwrite that value. Both methods walk the
' same lookup chain. A missing member, a null step or any exception gives 0 from the getter and
' False from the setter, so a caller cannot tell a stored 0 from a failed lookup.
Imports System
Imports System.Reflection

Friend Class StreamInfo
    Public Shared Function GetFirstSendTicks(stream As Object) As Long
        Try
            Dim getProp As MethodInfo = stream.GetType().GetMethod("get_RtpTransport", BindingFlags.NonPublic Or BindingFlags.Instance)
            If getProp IsNot Nothing Then
                Dim rtpTransport As Object = getProp.Invoke(stream, Nothing)
                If rtpTransport IsNot Nothing Then
                    Dim type As System.Type = rtpTransport.[GetType]()
                    If type IsNot Nothing AndAlso type.BaseType IsNot Nothing Then
                        ' The field is looked up on the base type because querying the derived
                        ' type does not return private fields declared by its base class.
                        Dim fiFirstSendTicks As FieldInfo = type.BaseType.GetField("_FirstSendTicks", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If fiFirstSendTicks IsNot Nothing Then
                            Return CLng(fiFirstSendTicks.GetValue(rtpTransport))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Returns True only after the value has been written.
    ''' </summary>
    Public Shared Function SetFirstSendTicks(stream As Object, value As Long) As Boolean
        Try
            Dim getProp As MethodInfo = stream.GetType().GetMethod("get_RtpTransport", BindingFlags.NonPublic Or BindingFlags.Instance)
            If getProp IsNot Nothing Then
                Dim rtpTransport As Object = getProp.Invoke(stream, Nothing)
                If rtpTransport IsNot Nothing Then
                    Dim type As System.Type = rtpTransport.[GetType]()
                    If type IsNot Nothing AndAlso type.BaseType IsNot Nothing Then
                        Dim fiFirstSendTicks As FieldInfo = type.BaseType.GetField("_FirstSendTicks", BindingFlags.NonPublic Or BindingFlags.Instance)
                        If fiFirstSendTicks IsNot Nothing Then
                            fiFirstSendTicks.SetValue(rtpTransport, value)
                            Return True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function
End Class
