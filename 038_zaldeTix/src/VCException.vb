''' <summary>
''' Unforeseen error has occured
''' </summary>
Public Class VCException
    Inherits Exception


    ''' <summary>
    ''' Callers append native error codes to the message.
    ''' </summary>
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
