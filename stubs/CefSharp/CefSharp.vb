' Stand-in for CefSharp (not served): the browser, handler and input types that 019 uses; no web engine.

Namespace CefSharp

    ''' <summary>
    ''' There is no engine process to start or stop.
    ''' </summary>
    Public Class Cef
        ''' <summary>
        ''' Returns True without starting anything, unlike CefSharp, whose Initialize starts the CEF
        ''' engine and returns False when that fails.
        ''' </summary>
        Public Shared Function Initialize(settings As OffScreen.CefSettings) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Does nothing here, unlike CefSharp, where Shutdown closes down the CEF engine.
        ''' </summary>
        Public Shared Sub Shutdown()
        End Sub
    End Class

    Public Interface IWebBrowser
    End Interface

    Public Interface IFrame
        ReadOnly Property IsMain As Boolean
        Sub LoadUrl(url As String)
        Sub ExecuteJavaScriptAsync(code As String, scriptUrl As String, startLine As Integer)
    End Interface

    Public Interface IBrowser
        ReadOnly Property MainFrame As IFrame
        Function GetHost() As IBrowserHost
        Sub GoBack()
        Sub GoForward()
        Sub Reload()
    End Interface

    Public Interface IBrowserHost
        Property WindowlessFrameRate As Integer
        Sub SendFocusEvent(setFocus As Boolean)
        Sub SendMouseMoveEvent(mouseEvent As MouseEvent, mouseLeave As Boolean)
        Sub SendMouseClickEvent(mouseEvent As MouseEvent, mouseButtonType As MouseButtonType, mouseUp As Boolean, clickCount As Integer)
        Sub SendKeyEvent(keyEvent As KeyEvent)
        Sub CloseBrowser(forceClose As Boolean)
    End Interface

    Public Interface ILoadHandler
        Sub OnLoadingStateChange(chromiumWebBrowser As IWebBrowser, loadingStateChangedArgs As LoadingStateChangedEventArgs)
        Sub OnFrameLoadStart(chromiumWebBrowser As IWebBrowser, frameLoadStartArgs As FrameLoadStartEventArgs)
        Sub OnFrameLoadEnd(chromiumWebBrowser As IWebBrowser, frameLoadEndArgs As FrameLoadEndEventArgs)
        Sub OnLoadError(chromiumWebBrowser As IWebBrowser, loadErrorArgs As LoadErrorEventArgs)
    End Interface

    ''' <summary>
    ''' Returning True with newBrowser left Nothing keeps a popup from opening a window of its own.
    ''' </summary>
    Public Interface ILifeSpanHandler
        Function OnBeforePopup(chromiumWebBrowser As IWebBrowser, browser As IBrowser, frame As IFrame, targetUrl As String, ByRef newBrowser As IWebBrowser) As Boolean
    End Interface

    ''' <summary>
    ''' Returning False with suppressMessage True drops the dialog as if the page never showed it.
    ''' </summary>
    Public Interface IJsDialogHandler
        Function OnJSDialog(chromiumWebBrowser As IWebBrowser, browser As IBrowser, originUrl As String, messageText As String, ByRef suppressMessage As Boolean) As Boolean
    End Interface

    ''' <summary>
    ''' data points to one array of Single samples per channel, noOfFrames samples each.
    ''' </summary>
    Public Interface IAudioHandler
        Sub OnAudioStreamStarted(chromiumWebBrowser As IWebBrowser, browser As IBrowser, sampleRate As Integer, channels As Integer)
        Sub OnAudioStreamPacket(chromiumWebBrowser As IWebBrowser, browser As IBrowser, data As IntPtr, noOfFrames As Integer, pts As Long)
    End Interface

    Public Class LoadingStateChangedEventArgs
        Inherits EventArgs
    End Class

    Public Class FrameLoadStartEventArgs
        Inherits EventArgs
    End Class

    Public Class FrameLoadEndEventArgs
        Inherits EventArgs
        Public Sub New(frame As IFrame)
            Me.Frame = frame
        End Sub
        Public ReadOnly Property Frame As IFrame
    End Class

    Public Enum CefErrorCode
        None = 0
        InvalidUrl = -300
    End Enum

    Public Class LoadErrorEventArgs
        Inherits EventArgs
        Public Sub New(errorCode As CefErrorCode)
            Me.ErrorCode = errorCode
        End Sub
        Public ReadOnly Property ErrorCode As CefErrorCode
    End Class

    Public Class WindowInfo
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property WindowlessRenderingEnabled As Boolean
    End Class

    Public Class BrowserSettings
        ''' <summary>
        ''' The autoDispose argument is ignored here; in CefSharp it decides whether the settings
        ''' are disposed once the browser has been created from them.
        ''' </summary>
        Public Sub New(autoDispose As Boolean)
        End Sub
        Public Property WindowlessFrameRate As Integer = 30
    End Class

    <Flags>
    Public Enum CefEventFlags
        None = 0
        ShiftDown = 1 << 1
        LeftMouseButton = 1 << 4
    End Enum

    Public Enum MouseButtonType
        Left = 0
        Middle = 1
        Right = 2
    End Enum

    Public Structure MouseEvent
        Public X As Integer
        Public Y As Integer
        Public Modifiers As CefEventFlags
        Public Sub New(x As Integer, y As Integer, modifiers As CefEventFlags)
            Me.X = x
            Me.Y = y
            Me.Modifiers = modifiers
        End Sub
    End Structure

    Public Enum KeyEventType
        KeyDown = 1
        KeyUp = 2
        [Char] = 3
    End Enum

    Public Structure KeyEvent
        Public Type As KeyEventType
        Public Modifiers As CefEventFlags
        Public WindowsKeyCode As Integer
        Public NativeKeyCode As Integer
    End Structure

    Public Enum PaintElementType
        View = 0
        Popup = 1
    End Enum

    Public Structure Rect
        Public X As Integer
        Public Y As Integer
        Public Width As Integer
        Public Height As Integer
        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub
    End Structure

End Namespace
