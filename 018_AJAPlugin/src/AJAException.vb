' Exception raised when an AJA device cannot be created, carrying a message.
Imports AVSDK

Public Class AJAException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
