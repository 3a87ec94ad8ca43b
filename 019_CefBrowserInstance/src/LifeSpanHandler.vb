''' <summary>
''' An off-screen browser has no window for a popup, so the popup's page is loaded in this browser.
''' </summary>
Public Class LifeSpanHandler
    Implements ILifeSpanHandler

    Private m_Browser As ChromiumWebBrowser

    Public Sub New(browser As ChromiumWebBrowser)
        m_Browser = browser
    End Sub

    Public Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, ByRef newBrowser As IWebBrowser) As Boolean Implements ILifeSpanHandler.OnBeforePopup
        m_Browser.Load(targetUrl)
        newBrowser = Nothing
        Return True
    End Function

End Class
