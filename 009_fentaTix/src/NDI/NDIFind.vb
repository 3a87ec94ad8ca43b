' Lists the NDI sources currently visible on the network. The constructor creates one native
' finder instance in m_Instance. GetSources queries that instance on each call, and
' DisposeInternal destroys it. Each native source record becomes an NDISource whose strings are
' copied into managed memory.
Imports System.Runtime.InteropServices

Namespace NDI
Public Class NDIFind
    Inherits NDIBase

    Public Sub New(showLocal As Boolean)
        MyBase.New()
        Me.InitLibrary()
        Dim param As New NDIUnmanaged.NDIlib_find_create_t()
        ' A zero group list means the "public" group. p_extra_ips is also left zero.
        param.p_groups = IntPtr.Zero
        param.show_local_sources = showLocal
        Me.m_Instance = NDIUnmanaged.NDIlib_find_create_v2(param)
        If Me.m_Instance = IntPtr.Zero Then
            Throw (New NDIException("Could not initialize NDI Find"))
        End If
    End Sub

    Public Function GetSources() As NDISource()
        Dim r As New List(Of NDISource)()
        Dim cnt As Integer = 0
        ' A zero pointer skips the loop and yields an empty array. Otherwise cnt gives how many
        ' records follow srcptr.
        Dim srcptr As IntPtr = NDIUnmanaged.NDIlib_find_get_current_sources(Me.m_Instance, cnt)
        If srcptr <> IntPtr.Zero Then
            For index As Integer = 0 To cnt - 1
                ' calculate the address
                Dim runptr As New NDIUnmanaged.NDIlib_source_t()
                ' Records sit back to back, so record index starts at srcptr plus index times the
                ' struct size. With two pointers per record on a 64-bit process, index 2 is at
                ' byte 32.
                Dim curaddr As IntPtr = calneRelNative.PtrOffset(srcptr, Marshal.SizeOf(runptr) * index)
                ' copy over
                runptr = CType(Marshal.PtrToStructure(curaddr, GetType(NDIUnmanaged.NDIlib_source_t)), NDIUnmanaged.NDIlib_source_t)
                ' deal with it
                Dim source As New NDISource()
                ' GetUTF8String stops at the first zero byte or after 4096 bytes, whichever comes
                ' first.
                source.IPAddress = NDIUnmanaged.GetUTF8String(runptr.p_ip_address)
                source.Name = NDIUnmanaged.GetUTF8String(runptr.p_ndi_name)
                r.Add(source)
            Next
        End If
        Return r.ToArray()
    End Function

    Protected Overrides Sub DisposeInternal(h As IntPtr)
        NDIUnmanaged.NDIlib_find_destroy(Me.m_Instance)
    End Sub
End Class
End Namespace
