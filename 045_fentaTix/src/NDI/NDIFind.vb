' Discovers NDI sources on the network and returns them as managed NDISource objects. The
' constructor loads the library and creates a native finder, whose handle is kept in m_Instance.
' GetSources reads that finder's current list, and DisposeInternal destroys the finder.
Imports System.Runtime.InteropServices

Namespace NDI
Public Class NDIFind
    Inherits NDIBase

    Public Sub New(ByVal showLocal As Boolean)
        InitLibrary()

        Dim c As New NDIUnmanaged.NDIlib_find_create_t
        c.p_groups = IntPtr.Zero
        c.show_local_sources = showLocal

        m_Instance = NDIUnmanaged.NDIlib_find_create2(c)
        ' A zero handle means the finder could not be created, so construction fails instead of
        ' leaving an unusable object.
        If (m_Instance = IntPtr.Zero) Then Throw New NDIException("Could not initialize NDI Find")
    End Sub

    Public Function GetSources() As NDISource()
        Dim sources As New List(Of NDISource)
        Dim count As Integer = 0
        ' A timeout of 0 returns the list as it stands now without waiting, and the native call
        ' fills in count.
        Dim pSources As IntPtr = NDIUnmanaged.NDIlib_find_get_sources(m_Instance, count, 0)

        If (pSources <> IntPtr.Zero) Then
            For i As Integer = 0 To count - 1
                Dim s As NDIUnmanaged.NDIlib_source_t = Nothing
                ' The sources form one contiguous native array, so entry i starts i struct-sizes
                ' past pSources; the third entry, for example, starts 2 * SizeOf bytes in.
                Dim ptr3 As IntPtr = calneRelNative.PtrOffset(pSources, Marshal.SizeOf(s) * i)
                s = CType(Marshal.PtrToStructure(ptr3, GetType(NDIUnmanaged.NDIlib_source_t)), NDIUnmanaged.NDIlib_source_t)

                Dim s2 As New NDISource
                s2.IPAddress = NDIUnmanaged.GetUTF8String(s.p_ip_address)
                s2.Name = NDIUnmanaged.GetUTF8String(s.p_ndi_name)

                sources.Add(s2)
            Next
        End If
        Return sources.ToArray
    End Function

    Protected Overrides Sub DisposeInternal(h As System.IntPtr)
        NDIUnmanaged.NDIlib_find_destroy(m_Instance)
    End Sub
End Class
End Namespace
