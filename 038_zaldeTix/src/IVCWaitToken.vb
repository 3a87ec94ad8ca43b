''' <summary>
''' Lets a waiting operation poll whether its wait was cancelled.
''' </summary>
Public Interface IVCWaitToken
    Function IsCancelled() As Boolean
End Interface
