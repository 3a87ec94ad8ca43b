''' <summary>
''' Wait token whose IsCancelled always returns False, so no wait is ever cancelled.
''' </summary>
Public Class NullWaitToken
    Implements IVCWaitToken
    Public Function IsCancelled() As Boolean Implements IVCWaitToken.IsCancelled
        Return False
    End Function
End Class
