Imports System.Runtime.InteropServices

''' <summary>
''' Starts a program through the desktop's shell view, so it runs with the shell's rights and not
''' with the updater's.
''' </summary>
Friend Class ExplorerLauncher
    ''' <summary>
    ''' Location handed to FindWindowSW; 0 selects the desktop rather than a folder window.
    ''' </summary>
    Private Const CSIDL_DESKTOP As Integer = 0
    Private Const SWC_DESKTOP As Integer = 8
    ''' <summary>
    ''' Makes FindWindowSW return the window's automation object, which the method then casts to
    ''' IServiceProvider; without it the call would give no object to cast.
    ''' </summary>
    Private Const SWFO_NEEDDISPATCH As Integer = 1
    ''' <summary>
    ''' Asks GetItemObject for an object for the view as a whole, not for its selected items.
    ''' </summary>
    Private Const SVGIO_BACKGROUND As UInteger = 0
    Private Shared ReadOnly CLSID_ShellWindows As New Guid("9BA05972-F6A8-11CF-A442-00A0C90A8F39")
    Private Shared ReadOnly SID_STopLevelBrowser As New Guid("4C96BE40-915C-11CF-99D3-00AA004AE837")
    Private Shared ReadOnly IID_IDispatch As New Guid("00020400-0000-0000-C000-000000000046")

    ''' <summary>
    ''' A private COM declaration distinct from System.IServiceProvider; the cast at QueryService
    ''' reaches the desktop through this one.
    ''' </summary>
    <ComImport(), Guid("6D5140C1-7436-11CE-8034-00AA006009FA"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IServiceProvider
        Sub QueryService(ByRef guidService As Guid, ByRef riid As Guid, <MarshalAs(UnmanagedType.IUnknown)> ByRef ppvObject As Object)
    End Interface

    ''' <summary>
    ''' InterfaceIsIUnknown binds calls by vtable slot, so every method must stay in the native
    ''' order; QueryActiveShellView is the only one called, and the entries before it keep it in its
    ''' slot.
    ''' </summary>
    <ComImport(), Guid("000214E2-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellBrowser
        Sub GetWindow(ByRef phwnd As IntPtr)
        Sub ContextSensitiveHelp(fEnterMode As Boolean)
        Sub InsertMenusSB(hmenuShared As IntPtr, lpMenuWidths As IntPtr)
        Sub SetMenuSB(hmenuShared As IntPtr, holemenuRes As IntPtr, hwndActiveObject As IntPtr)
        Sub RemoveMenusSB(hmenuShared As IntPtr)
        Sub SetStatusTextSB(<MarshalAs(UnmanagedType.LPWStr)> pszStatusText As String)
        Sub EnableModelessSB(fEnable As Boolean)
        Sub TranslateAcceleratorSB(pmsg As IntPtr, wID As UShort)
        Sub BrowseObject(pidl As IntPtr, wFlags As UInteger)
        Sub GetViewStateStream(grfMode As UInteger, ByRef ppStrm As IntPtr)
        Sub GetControlWindow(id As UInteger, ByRef phwnd As IntPtr)
        Sub SendControlMsg(id As UInteger, uMsg As UInteger, wParam As IntPtr, lParam As IntPtr, ByRef pret As IntPtr)
        Sub QueryActiveShellView(ByRef ppshv As IShellView)
    End Interface

    ''' <summary>
    ''' The same slot ordering applies here: GetItemObject is the only method used and must remain
    ''' thirteenth.
    ''' </summary>
    <ComImport(), Guid("000214E3-0000-0000-C000-000000000046"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Private Interface IShellView
        Sub GetWindow(ByRef phwnd As IntPtr)
        Sub ContextSensitiveHelp(fEnterMode As Boolean)
        Sub TranslateAccelerator(pmsg As IntPtr)
        Sub EnableModeless(fEnable As Boolean)
        Sub UIActivate(uState As UInteger)
        Sub Refresh()
        Sub CreateViewWindow(psvPrevious As IntPtr, pfs As IntPtr, psb As IntPtr, prcView As IntPtr, ByRef phWnd As IntPtr)
        Sub DestroyViewWindow()
        Sub GetCurrentInfo(pfs As IntPtr)
        Sub AddPropertySheetPages(dwReserved As UInteger, pfn As IntPtr, lparam As IntPtr)
        Sub SaveViewState()
        Sub SelectItem(pidlItem As IntPtr, uFlags As UInteger)
        Sub GetItemObject(uItem As UInteger, ByRef riid As Guid, <MarshalAs(UnmanagedType.IDispatch)> ByRef ppv As Object)
    End Interface

    ''' <summary>
    ''' Windows, desktop and folderView are Objects, so their calls bind late and need Option Strict
    ''' Off; no step checks for Nothing, so without a running desktop shell the method throws
    ''' instead of returning.
    ''' </summary>
    Public Shared Sub ShellExecuteFromExplorer(szFile As String, szParameters As String, szDirectory As String, szOperation As String, nShowCmd As Integer)
        ' The desktop window of the running shell, its top-level browser and active view.
        Dim windows As Object = Activator.CreateInstance(Type.GetTypeFromCLSID(CLSID_ShellWindows))
        Dim hwnd As Integer = 0
        ' hwnd receives the desktop window's handle by reference but is not used afterwards.
        Dim desktop As Object = windows.FindWindowSW(CObj(CSIDL_DESKTOP), Nothing, SWC_DESKTOP, hwnd, SWFO_NEEDDISPATCH)
        Dim browser As Object = Nothing
        ' GetType(IShellBrowser).GUID supplies the IID from the attribute, so the object returned
        ' already answers to that interface.
        CType(desktop, IServiceProvider).QueryService(SID_STopLevelBrowser, GetType(IShellBrowser).GUID, browser)
        Dim view As IShellView = Nothing
        CType(browser, IShellBrowser).QueryActiveShellView(view)
        ' The view's folder object leads to the shell's automation object, which runs the file.
        Dim folderView As Object = Nothing
        view.GetItemObject(SVGIO_BACKGROUND, IID_IDispatch, folderView)
        ' nShowCmd is a standard show-window value, for example 1 for a normal window; the other
        ' arguments pass through unchanged.
        folderView.Application.ShellExecute(szFile, szParameters, szDirectory, szOperation, nShowCmd)
    End Sub
End Class
