''' <summary>
''' Wraps an NDI source finder. The constructor initialises the library, then creates a finder with
''' no group filter and the given local-source flag, and throws NDIException if the returned handle
''' is zero. GetSources reads the native count and a pointer to a contiguous array of
''' NDIlib_source_t, stepping by the struct size times the index, and turns each name and address
''' pointer into an NDISource. A zero pointer yields an empty array. DisposeInternal destroys the
''' finder.
''' </summary>
Public Class NDIFind
    Inherits NDIBase

    Public Sub New(ByVal showLocal As Boolean)
        MyBase.New()

        InitLibrary()

        Dim c As New NDIUnmanaged.NDIlib_find_create_t
        c.p_groups = Nothing
        c.show_local_sources = showLocal

        m_Instance = NDIUnmanaged.NDIlib_find_create_v2(c)

        If (m_Instance = IntPtr.Zero) Then
            Throw New NDIException("Could not initialize NDI Find")
        End If
    End Sub

    Public Function GetSources() As NDISource()
        Dim arr As New List(Of NDISource)()

        Dim numSrc As Integer = 0
        Dim ptr As IntPtr = NDIUnmanaged.NDIlib_find_get_current_sources(m_Instance, numSrc)

        If (ptr <> IntPtr.Zero) Then
            For i As Integer = 0 To (numSrc - 1)
                Dim s_src As New NDIUnmanaged.NDIlib_source_t
                Dim src As New NDISource
                Dim tmp As Object = System.Runtime.InteropServices.Marshal.PtrToStructure(PtrOffset(ptr, System.Runtime.InteropServices.Marshal.SizeOf(s_src) * i), GetType(NDIUnmanaged.NDIlib_source_t))
                s_src = CType(tmp, NDIUnmanaged.NDIlib_source_t)

                src.IPAddress = NDIUnmanaged.GetUTF8String(s_src.p_ip_address)
                src.Name = NDIUnmanaged.GetUTF8String(s_src.p_ndi_name)

                arr.Add(src)
            Next
        End If

        Return arr.ToArray()
    End Function

    Protected Overrides Sub DisposeInternal(ByVal h As IntPtr)
        NDIUnmanaged.NDIlib_find_destroy(m_Instance)
    End Sub
End Class
