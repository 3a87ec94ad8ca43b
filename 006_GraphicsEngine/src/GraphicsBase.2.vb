Public MustInherit Class GraphicsBase
    Implements IDisposable
    ''' <summary>
    ''' DisposeInternal disposes these in reverse order of registration and then empties the list.
    ''' AddDisp ignores Nothing.
    ''' </summary>
    Private m_Disposable As New List(Of IDisposable)
    Protected m_Lock As New GraphicsLock
    Protected Sub AddDisp(ByVal d As IDisposable)
        If Not d Is Nothing Then
            m_Disposable.Add(d)
        End If
    End Sub
    Protected Overridable Sub DisposeInternal()
        If Not m_Disposable Is Nothing Then
            For i As Integer = m_Disposable.Count - 1 To 0 Step -1
                Dim d As IDisposable = m_Disposable(i)
                If Not d Is Nothing Then
                    d.Dispose()
                End If
            Next
            m_Disposable.Clear()
        End If
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls
    ReadOnly Property IsDisposed As Boolean
        Get
            Return disposedValue
        End Get
    End Property

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' DisposeInternal runs at most once, and the disposing flag is not consulted.
        If Not Me.disposedValue Then
            DisposeInternal()
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
