''' <summary>
''' Base for disposable WebRTC objects. Dispose(True) runs the subclass's DisposeInternal at most
''' once, later calls only set the flag again, and finalization is suppressed.
''' </summary>
Public MustInherit Class WebRTCBase
    Implements IDisposable

    Protected Overridable Sub DisposeInternal()
    End Sub

    Private disposedValue As Boolean
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                DisposeInternal()
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
