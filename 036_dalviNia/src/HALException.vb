''' <summary>
''' Exception that carries only a message, passed unchanged to the base Exception.
''' </summary>
Public Class HALException
    Inherits Exception
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
End Class
