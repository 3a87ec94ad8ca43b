' Hosts one offscreen Chromium browser and republishes its frames through a named shared surface.
' Create allocates two local pixel buffers and the shared surface, then builds the browser. The
' URL loads only once BrowserInitialized fires and fills in the browser and host references that
' SendMessage and Close check for. Each paint callback copies the dirty rectangle into the view or
' popup buffer, rebuilds the shared surface from the full view buffer with the popup laid over it,
' and raises TextureReady with the surface name. Load errors and load ends become BrowserError and
' BrowserEnd, audio is forwarded as AudioReady, and CSS stored through SendMessage is injected
' when a main frame finishes loading.
Imports CefSharp
Imports CefSharp.OffScreen
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Text
Imports CefBrowserInstance.WASAPI

Public Class Browser
    Implements CefSharp.ILoadHandler

    Private m_Size As Drawing.Size
    Private m_IBrowser As CefSharp.IBrowser
    Private m_IHost As CefSharp.IBrowserHost
    Private WithEvents m_Browser As CefSharp.OffScreen.ChromiumWebBrowser

    Public Event TextureReady(sender As Object, e As BrowserEventArgs)
    Public Event BrowserError(sender As Object, e As BrowserEventArgs)
    Public Event BrowserEnd(sender As Object, e As EventArgs)

    Private WithEvents m_Renderer As RenderHandler
    Private m_SharedSurface As SharedSurface
    ''' <summary>
    ''' A fresh GUID on each InitSurface call keeps instances from sharing a surface; TextureReady
    ''' hands this name to the consumer so it can open the surface.
    ''' </summary>
    Private m_SharedSurfaceName As String

    'Local memory buffer for double buffering
    Private Class SurfaceSet
        ''' <summary>
        ''' Unmanaged block from AllocHGlobal; Pitch is bytes per row and Length is Pitch times
        ''' height.
        ''' </summary>
        Public pBits As IntPtr
        Public Pitch As Integer
        Public Length As Integer
    End Class
    ''' <summary>
    ''' m_Surface holds only view pixels and m_PopupSurface only popup pixels at the popup's own
    ''' origin; both are sized as the full view.
    ''' </summary>
    Private m_Surface As SurfaceSet
    Private m_PopupSurface As SurfaceSet

    Private m_URL As String
    Private m_CSS As String = ""

    Private WithEvents m_Audio As AudioHandler
    Public Event AudioReady(sender As Object, e As AudioStreamEventArgs)
    ''' <summary>
    ''' Set between a left MouseDown and MouseUp so that moves carry the LeftMouseButton flag, which
    ''' lets the page see drags.
    ''' </summary>
    Private m_MouseLeftDown As Boolean = False

    Public Sub Create(url As String, width As Integer, height As Integer, transparent As Boolean, fps As Integer)

        InitSurface(width, height)

        m_URL = url
        m_Size = New Size(width, height)

        Dim window As New CefSharp.WindowInfo
        window.Width = m_Size.Width
        window.Height = m_Size.Height
        window.WindowlessRenderingEnabled = True
        window.X = 0
        window.Y = 0

        Dim m_BrowserSetting As New CefSharp.BrowserSettings(False)
        m_BrowserSetting.WindowlessFrameRate = fps

        ' The fourth argument False stops the control creating its browser itself, so
        ' CreateBrowser can supply the windowless WindowInfo sized to the surface; the empty
        ' address loads nothing until BrowserInitialized.
        m_Browser = New CefSharp.OffScreen.ChromiumWebBrowser("", Nothing, Nothing, False, Nothing, True)

        m_Browser.CreateBrowser(window, m_BrowserSetting)
        m_Browser.LifeSpanHandler = New LifeSpanHandler(m_Browser)

        m_Audio = New AudioHandler

        m_Browser.AudioHandler = m_Audio

        m_Renderer = New RenderHandler(m_Size)
        m_Browser.RenderHandler = m_Renderer

        ' The class itself is the load handler, so OnFrameLoadEnd and OnLoadError below receive
        ' load results.
        m_Browser.LoadHandler = Me
        m_Browser.JsDialogHandler = New UIHandler

    End Sub

    Private Sub m_Browser_BrowserInitialized(sender As Object, e As EventArgs) Handles m_Browser.BrowserInitialized

        ' Until this runs, m_IBrowser and m_IHost stay Nothing, which is why SendMessage and Close
        ' test them.
        m_IBrowser = m_Browser.GetBrowser
        m_IHost = m_IBrowser.GetHost
        m_Browser.Load(m_URL)

        ' Logs the rate the host reports, to compare with the fps requested in Create.
        Console.WriteLine("ActualFrameRate: " & m_IHost.WindowlessFrameRate)

    End Sub

    Private Sub InitSurface(width As Integer, height As Integer)

        ' For 1280x720 the pitch is 5120 bytes and the size 3,686,400 bytes.
        Dim pitch As Integer = width * 4  'width * 4bpp
        Dim size As Integer = pitch * height 'Total size = Pitch * Height

        m_SharedSurfaceName = Guid.NewGuid().ToString
        m_SharedSurface = MMSharedSurface.Create(m_SharedSurfaceName, New Drawing.Size(width, height), pitch, SharedSurfaceFormat.ARGB)

        'Create 2 buffers for double buffering
        m_Surface = New SurfaceSet
        m_Surface.Pitch = pitch
        m_Surface.Length = size
        m_PopupSurface = New SurfaceSet
        m_PopupSurface.Pitch = pitch
        m_PopupSurface.Length = size

        ' AllocHGlobal does not clear memory, so areas not yet painted hold whatever the block
        ' contained.
        m_Surface.pBits = Marshal.AllocHGlobal(size)
        m_PopupSurface.pBits = Marshal.AllocHGlobal(size)

    End Sub

    ''' <summary>
    ''' cmd picks the action and value carries pipe-separated arguments; unknown commands and
    ''' malformed values are dropped silently, as is anything needing the browser or host before
    ''' initialization.
    ''' </summary>
    Public Sub SendMessage(cmd As String, value As String)

        Dim m_MouseEvent As New CefSharp.MouseEvent

        Select Case cmd

            Case "GoBack"

                If m_IBrowser IsNot Nothing Then

                    m_IBrowser.GoBack()

                End If

            Case "GoForward"

                If m_IBrowser IsNot Nothing Then

                    m_IBrowser.GoForward()

                End If

            Case "ReloadPage"

                If m_IBrowser IsNot Nothing Then

                    m_IBrowser.Reload()

                End If

            Case "SetCSS"

                ' The decoded CSS is only stored; it applies at the next main-frame load end, not
                ' to the current page.
                m_CSS = System.Web.HttpUtility.UrlDecode(value)

            Case "Browse"

                If m_IBrowser IsNot Nothing Then

                    m_IBrowser.MainFrame.LoadUrl(value)

                End If

            Case "SetFocus"

                If m_IHost IsNot Nothing Then

                    m_IHost.SendFocusEvent(True)

                End If

            Case "MouseMove"

                If m_IHost IsNot Nothing Then

                    ' Expects "x|y"; any extra fields are ignored.
                    Dim p() As String = value.Split("|")
                    If Not CreateMouseEvent(p, m_MouseEvent) Then Exit Sub

                    m_IHost.SendMouseMoveEvent(m_MouseEvent, False)

                End If

            Case "MouseDown", "MouseUp"

                If m_IHost IsNot Nothing Then

                    Dim p() As String = value.Split("|")

                    ' Needs exactly "x|y|button|clicks"; "120|45|0|1" sends a single click of
                    ' button 0 at 120,45.
                    If p.Length <> 4 Then Exit Sub
                    If Not CreateMouseEvent(p, m_MouseEvent) Then Exit Sub

                    Dim type As Integer = 0
                    If Not Integer.TryParse(p(2), type) Then Exit Sub

                    Dim count As Integer = 0
                    If Not Integer.TryParse(p(3), count) Then Exit Sub

                    If cmd = "MouseDown" Then
                        m_IHost.SendMouseClickEvent(m_MouseEvent, type, False, count)
                        ' The event was built before this flag changes, so the press itself
                        ' carries the flags from before it, while moves and the release that
                        ' follow carry LeftMouseButton.
                        If type = 0 Then m_MouseLeftDown = True
                    Else
                        m_IHost.SendMouseClickEvent(m_MouseEvent, type, True, count)
                        If type = 0 Then m_MouseLeftDown = False
                    End If

                End If

            Case "KeyDown", "KeyUp", "KeyPress"

                If m_IHost IsNot Nothing Then

                    ' Expects "code|shift", e.g. "65|True" sends code 65 with ShiftDown; the shift
                    ' field goes through Boolean.TryParse, and anything else drops the message.
                    Dim p() As String = value.Split("|")

                    If p.Length = 2 Then

                        Dim keycode As Integer = 0
                        Dim shift As Boolean = False
                        Dim m_KeyEvent As New KeyEvent

                        If Integer.TryParse(p(0), keycode) AndAlso Boolean.TryParse(p(1), shift) Then

                            m_KeyEvent.WindowsKeyCode = keycode
                            ' The same number serves as both the Windows and the native key code.
                            m_KeyEvent.NativeKeyCode = keycode

                            If shift Then m_KeyEvent.Modifiers = CefEventFlags.ShiftDown

                            If cmd = "KeyDown" Then
                                m_KeyEvent.Type = KeyEventType.KeyDown
                                m_IHost.SendKeyEvent(m_KeyEvent)
                            ElseIf cmd = "KeyPress" Then
                                m_KeyEvent.Type = KeyEventType.Char
                                m_IHost.SendKeyEvent(m_KeyEvent)
                            Else
                                m_KeyEvent.Type = KeyEventType.KeyUp
                                m_IHost.SendKeyEvent(m_KeyEvent)
                            End If

                        End If

                    End If

                End If

        End Select

    End Sub

    ''' <summary>
    ''' Parses the first two fields as x and y and adds the left-button flag from m_MouseLeftDown;
    ''' on failure it returns False and leaves e as passed in.
    ''' </summary>
    Private Function CreateMouseEvent(p() As String, ByRef e As CefSharp.MouseEvent) As Boolean

        Dim x As Integer = 0
        Dim y As Integer = 0
        Dim f As Boolean

        If p.Length >= 2 AndAlso Integer.TryParse(p(0), x) AndAlso Integer.TryParse(p(1), y) Then

            Dim flags As CefEventFlags = CefEventFlags.None
            If m_MouseLeftDown Then flags = CefEventFlags.LeftMouseButton
            e = New CefSharp.MouseEvent(x, y, flags)
            f = True

        Else

            f = False

        End If

        Return f

    End Function


    ''' <summary>
    ''' Copies a rectangle row by row, Width*4 bytes per row, between buffers of different strides.
    ''' With X=10, Y=5, Width=100 and stride 5120, the first source row starts at offset 5*5120+40 =
    ''' 25640 and each row copies 400 bytes.
    ''' </summary>
    Private Sub CopyRect(src As IntPtr, srcStride As Integer, srcRect As Rectangle,
                           dst As IntPtr, dstStride As Integer, dstX As Integer, dstY As Integer)

        Dim srcY As Integer = srcRect.Y
        Dim dstYY As Integer = dstY
        Dim size As Integer = srcRect.Width * 4
        Dim srcPtr As IntPtr
        Dim dstPtr As IntPtr

        For i As Integer = 0 To srcRect.Height - 1
            srcPtr = New IntPtr(src.ToInt64 + ((srcY + i) * srcStride) + srcRect.X * 4)
            dstPtr = New IntPtr(dst.ToInt64 + ((dstYY + i) * dstStride) + dstX * 4)
            Kernel32.CopyMemory(dstPtr, srcPtr, CType(size, UInteger))
        Next

    End Sub

    Public Sub OnLoadingStateChange(chromiumWebBrowser As IWebBrowser, loadingStateChangedArgs As LoadingStateChangedEventArgs) Implements CefSharp.ILoadHandler.OnLoadingStateChange

    End Sub

    Public Sub OnFrameLoadStart(chromiumWebBrowser As IWebBrowser, frameLoadStartArgs As FrameLoadStartEventArgs) Implements CefSharp.ILoadHandler.OnFrameLoadStart

    End Sub

    Public Sub OnFrameLoadEnd(chromiumWebBrowser As IWebBrowser, frameLoadEndArgs As FrameLoadEndEventArgs) Implements CefSharp.ILoadHandler.OnFrameLoadEnd

        ' Focus is sent only when the main frame finishes, so input reaches the page after
        ' navigation.
        If frameLoadEndArgs IsNot Nothing AndAlso frameLoadEndArgs.Frame IsNot Nothing AndAlso frameLoadEndArgs.Frame.IsMain Then
            If m_IHost IsNot Nothing Then
                m_IHost.SendFocusEvent(True)
            End If
        End If

        ' Raised for every frame that finishes, subframes included.
        RaiseEvent BrowserEnd(Me, EventArgs.Empty)

    End Sub

    Public Sub OnLoadError(chromiumWebBrowser As IWebBrowser, loadErrorArgs As LoadErrorEventArgs) Implements CefSharp.ILoadHandler.OnLoadError

        If loadErrorArgs Is Nothing Then
            Exit Sub
        End If

        Dim e As New BrowserEventArgs
        ' Message carries the error code's name, not descriptive text.
        e.Message = loadErrorArgs.ErrorCode.ToString()

        RaiseEvent BrowserError(Me, e)

    End Sub

    ''' <summary>
    ''' With a host the browser is closed forcibly; before initialization there is no host, so the
    ''' control is disposed directly.
    ''' </summary>
    Public Sub Close()
        If m_Browser IsNot Nothing Then
            If m_IHost IsNot Nothing Then
                m_IHost.CloseBrowser(True)
            Else
                m_Browser.Dispose()
            End If
        End If
    End Sub

    Private Sub m_Renderer_RenderPaint(sender As Object, e As RenderPaintEventArgs) Handles m_Renderer.RenderPaint

        Try

            ' View paints go to m_Surface and any other paint type to m_PopupSurface.
            Dim set1 = If(e.type = CefSharp.PaintElementType.View, m_Surface, m_PopupSurface)

            If set1.pBits <> IntPtr.Zero Then

                'Copy buffer to main buffer
                Dim srcStride As Integer = e.width * 4

                ' CEF's buffer is packed at e.width*4 bytes per row; only the dirty rectangle is
                ' copied, to the same position, so the rest of the local buffer keeps earlier
                ' frames.
                CopyRect(e.buffer, srcStride, New Rectangle(e.dirtyRect.X, e.dirtyRect.Y, e.dirtyRect.Width, e.dirtyRect.Height),
                            set1.pBits, set1.Pitch, e.dirtyRect.X, e.dirtyRect.Y)

                ' If the lock yields Zero, the update and TextureReady are skipped; the local
                ' buffer is already current, so the next paint catches up.
                Dim pSharedBuf = m_SharedSurface.LockBits

                If pSharedBuf <> IntPtr.Zero Then

                    ' The whole view buffer is copied first; a flat copy fits because the surface
                    ' was created with the same pitch, and it erases the previous popup overlay
                    ' since the view buffer never holds popup pixels.
                    Try

                        'Copy from double buffer to shared buffer
                        Kernel32.CopyMemory(pSharedBuf, m_Surface.pBits, CType(m_Surface.Length, UInteger))

                        'Copy popup if it exists
                        If m_Renderer.PopupVisible Then

                            Dim popuprect = m_Renderer.PopupRect

                            If popuprect.Width > 0 And popuprect.Height > 0 Then
                                ' Popup pixels start at the popup buffer's origin, so the source
                                ' rectangle sits at 0,0 and the destination is offset by
                                ' PopupRect.
                                Dim rect As New Rectangle(0, 0, popuprect.Width, popuprect.Height)
                                CopyRect(m_PopupSurface.pBits, m_PopupSurface.Pitch, rect, pSharedBuf, m_SharedSurface.Stride, popuprect.X, popuprect.Y)
                            End If

                        End If

                    Finally
                        ' Unlocking in Finally keeps a failed copy from leaving the surface
                        ' locked.
                        m_SharedSurface.UnlockBits()
                    End Try

                    Dim etex As New BrowserEventArgs
                    etex.SharedName = m_SharedSurfaceName

                    RaiseEvent TextureReady(Me, etex)

                End If

            End If

        Catch ex As Exception
            ' Errors are logged and swallowed so a bad frame does not escape the RenderPaint
            ' handler.
            Console.WriteLine("PaintError:" & ex.ToString)
        End Try

    End Sub

    Private Sub m_Audio_AudioReady(sender As Object, e As AudioStreamEventArgs) Handles m_Audio.AudioReady
        RaiseEvent AudioReady(Me, e)
    End Sub

    ''' <summary>
    ''' Runs on every frame load end but injects only into the main frame, and again after each
    ''' navigation so the style persists.
    ''' </summary>
    Private Sub m_Browser_FrameLoadEnd(sender As Object, e As FrameLoadEndEventArgs) Handles m_Browser.FrameLoadEnd

        If Not String.IsNullOrEmpty(m_CSS) Then

            Dim mf = e.Frame

            If mf IsNot Nothing AndAlso mf.IsMain Then

                Dim sb As New StringBuilder
                sb.AppendLine("var css = document.createElement('style');")
                ' UrlEncode writes spaces as "+", which decodeURIComponent keeps as "+", so they
                ' become %20: "a b" turns into "a+b" and then "a%20b". Encoding also keeps quotes
                ' and line breaks from ending the JavaScript string literal.
                sb.AppendLine("css.appendChild(document.createTextNode(decodeURIComponent(""" & System.Web.HttpUtility.UrlEncode(m_CSS).Replace("+", "%20") & """)));")
                sb.AppendLine("document.head.appendChild(css);")

                mf.ExecuteJavaScriptAsync(sb.ToString, "", 0)

            End If

        End If

    End Sub

End Class

''' <summary>
''' SharedName is filled for TextureReady and Message for BrowserError.
''' </summary>
Public Class BrowserEventArgs
    Inherits EventArgs
    Public SharedName As String
    Public Message As String
End Class
