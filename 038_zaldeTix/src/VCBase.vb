''' <summary>
''' VC objects derive from this class.  Dispose() should always be called when done with the instance
''' </summary>
Public MustInherit Class VCBase
    Implements IDisposable

    ''' <summary>
    ''' Some objects that derive from this class require an IVCWaitToken, which is a synchronization object. 
    ''' Instances of this class simply implement the interface.  In order for objects that derive from this class
    ''' to run an async function, they must provide an IVCWaitToken that returns false when the async request
    ''' is cancelled.
    ''' </summary>
    Protected m_NullToken As New NullWaitToken

    Public Event ThreadException(ByVal sender As Object, ByVal e As VCExceptionEventArgs)

    ''' <summary>
    ''' Raised on the calling thread, which for VCThread is the worker thread.
    ''' </summary>
    Protected Sub OnThreadException(ByVal ex As Exception, ByVal source As String)
        RaiseEvent ThreadException(Me, New VCExceptionEventArgs(ex, source))

    End Sub

    ''' <summary>
    ''' Override to free resources, and call MyBase.DisposeInternal at the end.
    ''' </summary>
    Protected Overridable Sub DisposeInternal()
    End Sub

    ''' <summary>
    ''' DisposeInternal runs at most once; later Dispose calls do nothing. The disposing argument is
    ''' not used.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            DisposeInternal()
        End If
        Me.disposedValue = True
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls
#End Region

End Class
