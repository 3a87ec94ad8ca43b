''' <summary>
''' Adds PTZ camera control, recording control and a web-control address to a receiver.
''' UpdateConfiguration asks the native receiver which of these features the connected source
''' supports and caches the answers in three fields. The PTZ methods and the recording queries check
''' the cached flags, so until UpdateConfiguration has run the flags stay False and those calls do
''' nothing or return defaults. Strings handed back by the library are copied into managed strings
''' and then returned with recv_free_string.
''' </summary>
Public Class NDIReceiveEx
    Inherits NDIReceive

    Private m_PTZEnabled As Boolean
    Private m_RecordingEnabled As Boolean
    Private m_WebURL As String

    Public Sub New(s As NDISource, preferUYVY As Boolean)
        MyBase.New(s, preferUYVY)
    End Sub

    ''' <summary>
    ''' Skipped while the handle is zero. Each call refreshes all three fields, so a later call
    ''' clears WebURL to Nothing if the source stops reporting an address.
    ''' </summary>
    Public Sub UpdateConfiguration()
        If m_Instance <> IntPtr.Zero Then
            m_PTZEnabled = NDIUnmanagedEx.NDIlib_recv_ptz_is_supported(m_Instance)
            m_RecordingEnabled = NDIUnmanagedEx.NDIlib_recv_recording_is_supported(m_Instance)
            Dim u As IntPtr = NDIUnmanagedEx.NDIlib_recv_get_web_control(m_Instance)
            If u <> IntPtr.Zero Then
                ' The text is copied before the native string is freed; swapping these two lines
                ' would read released memory.
                m_WebURL = NDIUnmanaged.GetUTF8String(u)
                NDIUnmanagedEx.NDIlib_recv_free_string(m_Instance, u)
            Else
                m_WebURL = Nothing
            End If
        End If
    End Sub

    Public ReadOnly Property WebURL As String
        Get
            Return m_WebURL
        End Get
    End Property

    Public ReadOnly Property PTZEnabled As Boolean
        Get
            Return m_PTZEnabled
        End Get
    End Property

    Public ReadOnly Property RecordingEnabled As Boolean
        Get
            Return m_RecordingEnabled
        End Get
    End Property

    Public Function IsRecording() As Boolean
        If m_RecordingEnabled Then
            Return NDIUnmanagedEx.NDIlib_recv_recording_is_recording(m_Instance)
        End If
        Return False
    End Function

    ''' <summary>
    ''' The times are subtracted as 100-nanosecond ticks: a start of 10,000,000 and a last of
    ''' 30,000,000 give 20,000,000 ticks, which is two seconds. Zero is returned when recording is
    ''' unsupported, when the query fails, or when last is not after start.
    ''' </summary>
    Public Function GetRecordingTime() As TimeSpan
        If m_RecordingEnabled Then
            Dim recv As New NDIUnmanagedEx.NDIlib_recv_recording_time_t
            If NDIUnmanagedEx.NDIlib_recv_recording_get_times(m_Instance, recv) Then
                If recv.last_Time > recv.start_Time Then
                    Return New TimeSpan(recv.last_Time - recv.start_Time)
                End If
            End If
        End If
        Return TimeSpan.Zero
    End Function

    Public Function GetRecordingFilename() As String
        If m_RecordingEnabled Then
            Dim t As IntPtr = NDIUnmanagedEx.NDIlib_recv_recording_get_filename(m_Instance)
            If t <> IntPtr.Zero Then
                Dim n = NDIUnmanaged.GetUTF8String(t)
                NDIUnmanagedEx.NDIlib_recv_free_string(m_Instance, t)
                Return n
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Starting is skipped if a recording is already running. Because IsRecording reports False
    ''' when recording is unsupported, a start is still attempted in that case. Stopping is sent
    ''' without any check.
    ''' </summary>
    Public Sub StartStopRecording(start As Boolean, filename As String)
        If start Then
            If Not IsRecording() Then
                Dim s As IntPtr = IntPtr.Zero
                ' A null or empty filename passes a zero pointer, and FreeUTF8String ignores zero,
                ' so the Finally block covers both cases. A failed start throws only after the
                ' buffer has been released.
                If Not String.IsNullOrEmpty(filename) Then
                    s = NDIUnmanaged.CreateUTF8String(filename)
                End If
                Try
                    If Not NDIUnmanagedEx.NDIlib_recv_recording_start(m_Instance, s) Then
                        Throw New NDIException("Could not start recording")
                    End If
                Finally
                    NDIUnmanaged.FreeUTF8String(s)
                End Try
            End If
        Else
            NDIUnmanagedEx.NDIlib_recv_recording_stop(m_Instance)
        End If
    End Sub

    ''' <summary>
    ''' Like the other PTZ calls, this does nothing until UpdateConfiguration has found PTZ support.
    ''' </summary>
    Public Sub PTZZoom(speed As Single)
        If m_PTZEnabled Then
            NDIUnmanagedEx.NDIlib_recv_ptz_zoom_speed(m_Instance, speed)
        End If
    End Sub

    Public Sub PTZFocus(speed As Single)
        If m_PTZEnabled Then
            NDIUnmanagedEx.NDIlib_recv_ptz_focus_speed(m_Instance, speed)
        End If
    End Sub

    ''' <summary>
    ''' True sends a manual focus value of 0; False hands focus back to the camera's auto focus.
    ''' </summary>
    Public Sub PTZFocusEnabled(enabled As Boolean)
        If m_PTZEnabled Then
            If enabled Then
                NDIUnmanagedEx.NDIlib_recv_ptz_focus(m_Instance, 0)
            Else
                NDIUnmanagedEx.NDIlib_recv_ptz_auto_focus(m_Instance)
            End If
        End If
    End Sub

    Public Sub PTZPanTilt(panSpeed As Single, tiltSpeed As Single)
        If m_PTZEnabled Then
            NDIUnmanagedEx.NDIlib_recv_ptz_pan_tilt_speed(m_Instance, panSpeed, tiltSpeed)
        End If
    End Sub

    Public Sub GetPosition(ByRef pan As Single, ByRef tilt As Single, ByRef zoom As Single,
                           ByRef focus As Single)
        If m_PTZEnabled Then
        End If
    End Sub

    ''' <summary>
    ''' Pan and tilt are set first, then zoom, then focus. The focus argument is used only when
    ''' focusEnabled is True; otherwise auto focus is selected.
    ''' </summary>
    Public Sub SetPosition(pan As Single, tilt As Single, zoom As Single, focusEnabled As Boolean, focus As Single)
        If m_PTZEnabled Then
            NDIUnmanagedEx.NDIlib_recv_ptz_pan_tilt(m_Instance, pan, tilt)
            NDIUnmanagedEx.NDIlib_recv_ptz_zoom(m_Instance, zoom)
            If focusEnabled Then
                NDIUnmanagedEx.NDIlib_recv_ptz_focus(m_Instance, focus)
            Else
                NDIUnmanagedEx.NDIlib_recv_ptz_auto_focus(m_Instance)
            End If
        End If
    End Sub
End Class
