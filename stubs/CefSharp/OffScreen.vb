' Stand-in for CefSharp.OffScreen (not served): a browser that loads no page and paints a plain white frame at its frame rate.

Namespace CefSharp.OffScreen

    ''' <summary>
    ''' The address is only stored and never loaded, so no FrameLoadEnd follows for it. CefSharp
    ''' instead loads the initial address once the browser exists. requestContext and
    ''' useLegacyRenderHandler are ignored here.
    ''' </summary>
    Public Class CefSettings
    End Class

    Public Interface IRenderHandler
        Function GetViewRect() As Rect
        Sub OnPaint(type As PaintElementType, dirtyRect As Rect, buffer As IntPtr, width As Integer, height As Integer)
        Sub OnPopupShow(show As Boolean)
        Sub OnPopupSize(rect As Rect)
    End Interface

    Public Class ChromiumWebBrowser
        Implements IWebBrowser, IDisposable

        Public Event BrowserInitialized As EventHandler
        Public Event FrameLoadEnd As EventHandler(Of FrameLoadEndEventArgs)

        ''' <summary>
        ''' Of these handlers, only LoadHandler and RenderHandler are ever called in this stub.
        ''' CefSharp also calls the others, for popups, the browser's lifetime, audio and JavaScript
        ''' dialogs.
        ''' </summary>
        Public Property LifeSpanHandler As ILifeSpanHandler
        Public Property AudioHandler As IAudioHandler
        Public Property RenderHandler As IRenderHandler
        Public Property LoadHandler As ILoadHandler
        Public Property JsDialogHandler As IJsDialogHandler

        Private m_Address As String
        Private m_OnAfterCreated As Action(Of IBrowser)
        Private m_Browser As StandInBrowser
        Private m_Timer As Timer
        Private m_Initialized As Boolean
        Private m_Buffer As IntPtr
        Private m_BufferSize As Size
        Private m_History As New List(Of String)
        Private m_HistoryIndex As Integer = -1
        Private m_Sync As New Object

        Public Sub New(address As String, browserSettings As BrowserSettings, requestContext As Object, automaticallyCreateBrowser As Boolean, onAfterBrowserCreated As Action(Of IBrowser), useLegacyRenderHandler As Boolean)
            m_Address = address
            m_OnAfterCreated = onAfterBrowserCreated
            If automaticallyCreateBrowser Then CreateBrowser(New WindowInfo, If(browserSettings, New BrowserSettings(True)))
        End Sub

        ''' <summary>
        ''' Like the engine, the browser comes up on another thread: BrowserInitialized is raised on
        ''' the first frame tick, after the caller has set its handlers.
        ''' </summary>
        Public Sub CreateBrowser(windowInfo As WindowInfo, browserSettings As BrowserSettings)
            m_Browser = New StandInBrowser(Me)
            m_Browser.WindowlessFrameRate = Math.Max(1, browserSettings.WindowlessFrameRate)
            Dim interval As Integer = 1000 \ m_Browser.WindowlessFrameRate
            m_Timer = New Timer(AddressOf OnFrame, Nothing, interval, interval)
        End Sub

        Public Function GetBrowser() As IBrowser
            Return m_Browser
        End Function

        Public Sub Load(url As String)
            If m_HistoryIndex >= 0 Then m_History.RemoveRange(m_HistoryIndex + 1, m_History.Count - m_HistoryIndex - 1)
            m_History.Add(url)
            m_HistoryIndex = m_History.Count - 1
            Navigate(url)
        End Sub

        Private Sub Navigate(url As String)
            If Not Uri.IsWellFormedUriString(url, UriKind.Absolute) Then
                If LoadHandler IsNot Nothing Then LoadHandler.OnLoadError(Me, New LoadErrorEventArgs(CefErrorCode.InvalidUrl))
                Exit Sub
            End If
            m_Address = url
            Dim e As New FrameLoadEndEventArgs(m_Browser)
            ' Load end is reported at once on the caller's thread, with no load start or
            ' loading-state change before it. CefSharp reports these later on its own threads.
            If LoadHandler IsNot Nothing Then LoadHandler.OnFrameLoadEnd(Me, e)
            RaiseEvent FrameLoadEnd(Me, e)
        End Sub

        Private Sub MoveInHistory(offset As Integer)
            Dim i As Integer = m_HistoryIndex + offset
            If i < 0 OrElse i >= m_History.Count Then Exit Sub
            m_HistoryIndex = i
            Navigate(m_History(i))
        End Sub

        Private Sub OnFrame(state As Object)
            If Not Monitor.TryEnter(m_Sync) Then Exit Sub
            Try
                If m_Timer Is Nothing Then Exit Sub
                If Not m_Initialized Then
                    m_Initialized = True
                    If m_OnAfterCreated IsNot Nothing Then m_OnAfterCreated(m_Browser)
                    RaiseEvent BrowserInitialized(Me, EventArgs.Empty)
                End If
                If RenderHandler Is Nothing Then Exit Sub
                Dim view As Rect = RenderHandler.GetViewRect()
                If view.Width <= 0 OrElse view.Height <= 0 Then Exit Sub
                If m_BufferSize.Width <> view.Width OrElse m_BufferSize.Height <> view.Height Then
                    Marshal.FreeHGlobal(m_Buffer)
                    Dim white(view.Width * view.Height * 4 - 1) As Byte
                    For i As Integer = 0 To white.Length - 1
                        white(i) = 255
                    Next
                    m_Buffer = Marshal.AllocHGlobal(white.Length)
                    Marshal.Copy(white, 0, m_Buffer, white.Length)
                    m_BufferSize = New Size(view.Width, view.Height)
                End If
                RenderHandler.OnPaint(PaintElementType.View, New Rect(0, 0, view.Width, view.Height), m_Buffer, view.Width, view.Height)
            Finally
                Monitor.Exit(m_Sync)
            End Try
        End Sub

        Private Sub Close()
            SyncLock m_Sync
                If m_Timer IsNot Nothing Then m_Timer.Dispose()
                m_Timer = Nothing
                Marshal.FreeHGlobal(m_Buffer)
                m_Buffer = IntPtr.Zero
                m_BufferSize = Size.Empty
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        ''' <summary>
        ''' The browser, its host and its one (main) frame; input reaches no page, so it is dropped.
        ''' </summary>
        Private Class StandInBrowser
            Implements IBrowser, IBrowserHost, IFrame

            Private m_Owner As ChromiumWebBrowser

            Public Sub New(owner As ChromiumWebBrowser)
                m_Owner = owner
            End Sub

            Public Property WindowlessFrameRate As Integer Implements IBrowserHost.WindowlessFrameRate

            Public ReadOnly Property MainFrame As IFrame Implements IBrowser.MainFrame
                Get
                    Return Me
                End Get
            End Property

            Public ReadOnly Property IsMain As Boolean Implements IFrame.IsMain
                Get
                    Return True
                End Get
            End Property

            Public Function GetHost() As IBrowserHost Implements IBrowser.GetHost
                Return Me
            End Function

            Public Sub GoBack() Implements IBrowser.GoBack
                m_Owner.MoveInHistory(-1)
            End Sub

            Public Sub GoForward() Implements IBrowser.GoForward
                m_Owner.MoveInHistory(1)
            End Sub

            Public Sub Reload() Implements IBrowser.Reload
                m_Owner.MoveInHistory(0)
            End Sub

            Public Sub LoadUrl(url As String) Implements IFrame.LoadUrl
                m_Owner.Load(url)
            End Sub

            ''' <summary>
            ''' The script is dropped, unlike CefSharp, which runs it in the frame.
            ''' </summary>
            Public Sub ExecuteJavaScriptAsync(code As String, scriptUrl As String, startLine As Integer) Implements IFrame.ExecuteJavaScriptAsync
            End Sub

            Public Sub SendFocusEvent(setFocus As Boolean) Implements IBrowserHost.SendFocusEvent
            End Sub

            Public Sub SendMouseMoveEvent(mouseEvent As MouseEvent, mouseLeave As Boolean) Implements IBrowserHost.SendMouseMoveEvent
            End Sub

            Public Sub SendMouseClickEvent(mouseEvent As MouseEvent, mouseButtonType As MouseButtonType, mouseUp As Boolean, clickCount As Integer) Implements IBrowserHost.SendMouseClickEvent
            End Sub

            Public Sub SendKeyEvent(keyEvent As KeyEvent) Implements IBrowserHost.SendKeyEvent
            End Sub

            Public Sub CloseBrowser(forceClose As Boolean) Implements IBrowserHost.CloseBrowser
                ' Closes at once and calls no life-span handler, unlike CefSharp, where closing is
                ' asynchronous.
                m_Owner.Close()
            End Sub
        End Class

    End Class

End Namespace
