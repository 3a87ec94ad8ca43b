''' <summary>
''' Lists monitors and top-level windows through user32. A window is listed when it is visible,
''' not cloaked and has a title; its handle is its UniqueID.
''' </summary>
Public Class GDIHelper

    Public Shared Function GetDisplays() As IntPtr()
        Dim monitors As New List(Of IntPtr)
        ' Null hdc and clip arguments enumerate every monitor of the desktop. The lambda appends
        ' each handle in enumeration order to the captured list, and returning True asks for the
        ' next one.
        User32.EnumDisplayMonitors(IntPtr.Zero, IntPtr.Zero,
            Function(hMonitor As IntPtr, hdc As IntPtr, ByRef rc As RECT, data As IntPtr)
                monitors.Add(hMonitor)
                Return True
            End Function, IntPtr.Zero)
        Return monitors.ToArray
    End Function

    Public Shared Function GetWindows() As DesktopWindow()
        Dim windows As New List(Of DesktopWindow)
        User32.EnumWindows(
            Function(hWnd As IntPtr, lParam As IntPtr)
                ' Hidden and cloaked windows are skipped, as are untitled ones below, so only
                ' windows that show on screen with a name are offered.
                If User32.IsWindowVisible(hWnd) AndAlso Not DWMAPI.IsCloaked(hWnd) Then
                    Dim length As Int32 = User32.GetWindowTextLength(hWnd)
                    If length > 0 Then
                        ' The extra character leaves room for the terminating null. Passing
                        ' sb.Capacity as the count lets a title of length 5 copy all 5 characters
                        ' into a buffer of 6.
                        Dim sb As New System.Text.StringBuilder(length + 1)
                        User32.GetWindowText(hWnd, sb, sb.Capacity)
                        ' The handle is stored as Int64 so that Win32Window can rebuild the IntPtr
                        ' from m_UniqueID.
                        windows.Add(New Win32Window(hWnd.ToInt64, sb.ToString))
                    End If
                End If
                ' True is returned for skipped windows as well, so enumeration always runs through
                ' every top-level window.
                Return True
            End Function, IntPtr.Zero)
        Return windows.ToArray
    End Function

End Class

''' <summary>
''' A monitor found by EnumDisplayMonitors. Its bounds are read live.
''' </summary>
Public Class GDIDisplay
    Inherits DesktopDisplay

    ''' <summary>
    ''' Only the handle is kept; bounds are asked for on each call, so layout or resolution changes
    ''' show up.
    ''' </summary>
    Private m_Monitor As IntPtr

    Public Sub New(displayIndex As Int32, monitor As IntPtr)
        MyBase.New(displayIndex)
        m_Monitor = monitor
    End Sub

    Public Overrides Function GetRectangle() As Rectangle
        Dim mi As New User32.MONITORINFO
        ' GetMonitorInfo needs cbSize set to the structure size before the call.
        mi.cbSize = Marshal.SizeOf(mi)
        If User32.GetMonitorInfo(m_Monitor, mi) Then
            ' Converts edges to width and height. For example, left -1920, top 0, right 0, bottom
            ' 1080 gives (-1920, 0, 1920, 1080). rcMonitor is the whole monitor, not the work
            ' area.
            Return New Rectangle(mi.rcMonitor.left, mi.rcMonitor.top, mi.rcMonitor.right - mi.rcMonitor.left, mi.rcMonitor.bottom - mi.rcMonitor.top)
        End If
        ' Nothing is an all-zero Rectangle, which is returned when the handle no longer answers.
        Return Nothing
    End Function

End Class

''' <summary>
''' A top-level window. The rectangle is the DWM frame without its shadow, or empty when the
''' window is gone.
''' </summary>
Public Class Win32Window
    Inherits DesktopWindow

    Public Sub New(id As Int64, name As String)
        MyBase.New(id, name)
    End Sub

    Public Overrides Function GetRectangle() As Rectangle
        Dim rc As New RECT
        ' DwmGetWindowAttribute returns an HRESULT, where 0 means success. The RECT edges become a
        ' Rectangle before going through Win32ScaleHelper.Scale.
        If DWMAPI.DwmGetWindowAttribute(New IntPtr(m_UniqueID), DWMAPI.DWMWA_EXTENDED_FRAME_BOUNDS, rc, CUInt(Marshal.SizeOf(rc))) = 0 Then
            Return Win32ScaleHelper.Scale(New Rectangle(rc.left, rc.top, rc.right - rc.left, rc.bottom - rc.top))
        End If
        Return Nothing
    End Function

End Class

''' <summary>
''' A top-down 32-bit DIB section selected into its own memory DC, so BitBlt and DrawIcon can draw
''' into memory that Data points at.
''' </summary>
Public Class GDIDIB
    Implements IDisposable

    ''' <summary>
    ''' Sequential layout keeps the native field order; the fields add up to 40 bytes, which biSize
    ''' reports.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure BITMAPINFOHEADER
        Public biSize As Int32
        Public biWidth As Int32
        Public biHeight As Int32
        Public biPlanes As Int16
        Public biBitCount As Int16
        Public biCompression As Int32
        Public biSizeImage As Int32
        Public biXPelsPerMeter As Int32
        Public biYPelsPerMeter As Int32
        Public biClrUsed As Int32
        Public biClrImportant As Int32
    End Structure

    <DllImport("gdi32.dll")>
    Private Shared Function CreateCompatibleDC(hdc As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function CreateDIBSection(hdc As IntPtr, ByRef pbmi As BITMAPINFOHEADER, usage As UInt32, ByRef ppvBits As IntPtr, hSection As IntPtr, offset As UInt32) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function SelectObject(hdc As IntPtr, h As IntPtr) As IntPtr
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteObject(h As IntPtr) As Boolean
    End Function

    <DllImport("gdi32.dll")>
    Private Shared Function DeleteDC(hdc As IntPtr) As Boolean
    End Function

    Private m_DC As IntPtr
    Private m_Bitmap As IntPtr
    Private m_Old As IntPtr
    Private m_Data As IntPtr
    Private m_Stride As Int32

    Public Sub New(sz As Size)
        Dim bi As New BITMAPINFOHEADER
        bi.biSize = Marshal.SizeOf(bi)
        bi.biWidth = sz.Width
        ' A negative height makes the rows run top-down.
        bi.biHeight = -sz.Height
        bi.biPlanes = 1
        bi.biBitCount = 32
        ' A zero hdc gives a memory DC compatible with the screen.
        m_DC = CreateCompatibleDC(IntPtr.Zero)
        ' Usage 0 means RGB colours. CreateDIBSection writes the pixel pointer into m_Data, and
        ' that memory belongs to m_Bitmap and lives as long as it does.
        m_Bitmap = CreateDIBSection(m_DC, bi, 0, m_Data, IntPtr.Zero, 0)
        ' The DC's previous bitmap is kept so Dispose can select it back, because a bitmap still
        ' selected into a DC cannot be deleted.
        m_Old = SelectObject(m_DC, m_Bitmap)
        ' 32-bit rows are already a multiple of four bytes, so the stride needs no padding: a
        ' width of 1920 gives 7680.
        m_Stride = sz.Width * 4
    End Sub

    Public ReadOnly Property DC As IntPtr
        Get
            Return m_DC
        End Get
    End Property

    Public ReadOnly Property Data As IntPtr
        Get
            Return m_Data
        End Get
    End Property

    Public ReadOnly Property Stride As Int32
        Get
            Return m_Stride
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The zero check makes repeated Dispose calls do nothing after the first.
        If m_DC <> IntPtr.Zero Then
            SelectObject(m_DC, m_Old)
            DeleteObject(m_Bitmap)
            DeleteDC(m_DC)
            m_DC = IntPtr.Zero
            m_Bitmap = IntPtr.Zero
            ' m_Data is cleared because the pixel memory went away with the bitmap.
            m_Data = IntPtr.Zero
        End If
    End Sub

End Class
