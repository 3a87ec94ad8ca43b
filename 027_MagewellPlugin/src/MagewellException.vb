''' <summary>
''' Raised when a channel cannot open, capture cannot start, or an input is already in use.
''' </summary>
Public Class MagewellException
	Inherits Exception
	Public Sub New(message As String)
		MyBase.New(message)
	End Sub

End Class
