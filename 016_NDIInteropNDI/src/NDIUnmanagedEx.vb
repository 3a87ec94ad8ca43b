Imports System.Runtime.InteropServices

''' <summary>
''' P/Invoke declarations for the receiver's PTZ, web-control and recording functions.
''' </summary>
<System.Security.SuppressUnmanagedCodeSecurity()>
Public Class NDIUnmanagedEx

    ''' <summary>
    ''' Both times are in 100 ns intervals.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure NDIlib_recv_recording_time_t
        Public start_Time As Long
        Public last_Time As Long
    End Structure

    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_is_supported(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_is_supported(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    ''' <summary>
    ''' Returns a UTF8 string to be released with NDIlib_recv_free_string, or zero.
    ''' </summary>
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_get_web_control(p_instance As IntPtr) As IntPtr
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub NDIlib_recv_free_string(p_instance As IntPtr, p_string As IntPtr)
    End Sub

    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_zoom(p_instance As IntPtr, zoom_value As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_zoom_speed(p_instance As IntPtr, zoom_speed As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_pan_tilt(p_instance As IntPtr, pan_value As Single, tilt_value As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_pan_tilt_speed(p_instance As IntPtr, pan_speed As Single, tilt_speed As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_auto_focus(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_focus(p_instance As IntPtr, focus_value As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_ptz_focus_speed(p_instance As IntPtr, focus_speed As Single) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    ''' <summary>
    ''' p_filename_hint is a UTF8 string or zero for a name of the runtime's choosing.
    ''' </summary>
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_start(p_instance As IntPtr, p_filename_hint As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_stop(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_is_recording(p_instance As IntPtr) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_get_filename(p_instance As IntPtr) As IntPtr
    End Function
    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function NDIlib_recv_recording_get_times(p_instance As IntPtr, ByRef p_times As NDIlib_recv_recording_time_t) As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function
End Class
