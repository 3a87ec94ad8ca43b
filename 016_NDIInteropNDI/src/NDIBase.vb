Imports System.Runtime.InteropServices

''' <summary>
''' Base of the finder, sender and receivers: holds the native instance and the capture structures,
''' and releases both on Dispose.
''' </summary>
Public MustInherit Class NDIBase
    Implements IDisposable

    Protected m_Instance As IntPtr = IntPtr.Zero
    Protected m_Video As NDIUnmanaged.NDIlib_video_frame_v2_t
    Protected m_Audio As NDIUnmanaged.NDIlib_audio_frame_v2_t
    Protected m_Metadata As NDIUnmanaged.NDIlib_metadata_frame_t

    Private Shared m_Initialized As Boolean = False

    <DllImport(NDIUnmanaged.DLL_PATH, CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function NDIlib_initialize() As <MarshalAs(UnmanagedType.U1)> Boolean
    End Function

    Protected Sub InitLibrary()
        SyncLock GetType(NDIBase)
            If Not m_Initialized Then
                NDIlib_initialize()
                m_Initialized = True
            End If
        End SyncLock
    End Sub

    Public Shared Function PtrOffset(p As IntPtr, offset As Integer) As IntPtr
        Return New IntPtr(p.ToInt64() + offset)
    End Function

    ''' <summary>
    ''' Returns the buffers of the last capture to the runtime and clears the structures.
    ''' </summary>
    Protected Sub Free()
        If m_Video.p_data <> IntPtr.Zero Then
            NDIUnmanaged.NDIlib_recv_free_video_v2(m_Instance, m_Video)
            m_Video = New NDIUnmanaged.NDIlib_video_frame_v2_t()
        End If
        If m_Audio.p_data <> IntPtr.Zero Then
            NDIUnmanaged.NDIlib_recv_free_audio_v2(m_Instance, m_Audio)
            m_Audio = New NDIUnmanaged.NDIlib_audio_frame_v2_t()
        End If
        If m_Metadata.p_data <> IntPtr.Zero Then
            NDIUnmanaged.NDIlib_recv_free_metadata(m_Instance, m_Metadata)
            m_Metadata = New NDIUnmanaged.NDIlib_metadata_frame_t()
        End If
    End Sub

    Protected Overridable Sub DisposeInternal(h As IntPtr)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Instance <> IntPtr.Zero Then
            Free()
            DisposeInternal(m_Instance)
            m_Instance = IntPtr.Zero
        End If
        GC.SuppressFinalize(Me)
    End Sub
End Class
