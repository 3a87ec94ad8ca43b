''' <summary>
''' Disposable base: derived classes free their resources in DisposeInternal and call
''' MyBase.DisposeInternal at the end.
''' </summary>
Public MustInherit Class InteropBase
    Implements IDisposable

    Private m_Disposed As Boolean

    Protected Overridable Sub DisposeInternal()
    End Sub

    ''' <summary>
    ''' DisposeInternal runs at most once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Disposed Then
            m_Disposed = True
            DisposeInternal()
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class
