''' <summary>
''' Exception for WebRTC failures; the second constructor appends the numeric code, giving a message
''' such as "Init failed: -5".
''' </summary>
Public Class WebRTCException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)

    End Sub


    Public Sub New(ByVal message As String, ByVal hr As Integer)
        MyBase.New(message & ": " & hr)

    End Sub


End Class
