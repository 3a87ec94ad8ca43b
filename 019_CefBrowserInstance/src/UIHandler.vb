''' <summary>
''' Nobody can answer a dialog in an off-screen browser, so alert, confirm and prompt are dropped.
''' </summary>
Public Class UIHandler
    Implements IJsDialogHandler

    Public Function OnJSDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, messageText As String, ByRef suppressMessage As Boolean) As Boolean Implements IJsDialogHandler.OnJSDialog
        suppressMessage = True
        Return False
    End Function

End Class
