Namespace NDI
''' <summary>
''' Carries only a message, with no inner exception.
''' </summary>
Public Class NDIException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class
End Namespace
