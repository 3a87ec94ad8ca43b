''' <summary>
''' Exception used throughout the plugin for device, channel and format errors.
''' </summary>
Public Class AJAException
    Inherits Exception

    Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class
