Imports System.Threading

''' <summary>
''' Runs work on a thread-pool (MTA) thread and waits for it, for COM calls that an STA caller
''' cannot make directly.
''' </summary>
Friend Class MTAInvoker

    Public Shared Sub Invoke(ByVal callback As WaitCallback)
        Dim e As Exception = Nothing
        Dim done As New AutoResetEvent(False)
        ThreadPool.QueueUserWorkItem(Sub(state)
                                         Try
                                             callback(Nothing)
                                         Catch ex As Exception
                                             e = ex
                                         Finally
                                             done.Set()
                                         End Try
                                     End Sub)
        done.WaitOne()
        done.Close()
        ' Rethrown on the caller's thread, keeping the original as InnerException.
        If e IsNot Nothing Then
            Throw New Exception(e.Message, e)
        End If
    End Sub

    Public Shared Function IsRequired() As Boolean
        Return Thread.CurrentThread.GetApartmentState() = ApartmentState.STA
    End Function
End Class
