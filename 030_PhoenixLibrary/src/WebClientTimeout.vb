' A WebClient that applies the constructor's millisecond timeout to each request it creates and
' decodes strings as UTF-8.
Imports System.Net

Public Class WebClientTimeout
    Inherits WebClient

    Private m_Timeout As Integer = 0

    Protected Overrides Function GetWebRequest(address As System.Uri) As System.Net.WebRequest
        Dim ret = MyBase.GetWebRequest(address)
        ret.Timeout = m_Timeout
        Return ret
    End Function
    Public Sub New(ByVal timeoutMs As Integer)
        m_Timeout = timeoutMs
        Encoding = System.Text.Encoding.UTF8
    End Sub
End Class
