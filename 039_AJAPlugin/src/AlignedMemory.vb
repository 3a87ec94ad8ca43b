' Provides unmanaged memory whose exposed pointer is rounded up to a requested alignment. The
' stream uses it for DMA buffers. The block is allocated in the constructor and released only
' through Dispose, which must free the original pointer, not the aligned one.
Imports System.Runtime.InteropServices

Friend Class AlignedMemory
    Implements IDisposable

    Private m_OriginalPointer As IntPtr
    Private m_AlignedPointer As IntPtr

    Sub New(ByVal len As Integer, ByVal alignment As Integer)
        ' Over-allocates by the alignment so the pointer can be advanced by up to alignment-1
        ' bytes and still stay inside the block.
        m_OriginalPointer = Marshal.AllocHGlobal(len + alignment)
        If alignment = 0 Then
            m_AlignedPointer = m_OriginalPointer
        Else
            Dim ptr As Long = 0
            If IntPtr.Size = 8 Then
                ptr = CType(m_OriginalPointer, IntPtr).ToInt64
            Else
                ptr = CType(m_OriginalPointer, IntPtr).ToInt32
            End If

            ' Steps forward to the next multiple. For example, address 5000 with alignment 4096
            ' becomes 8192, which uses 3192 of the 4096 spare bytes.
            While ptr Mod alignment <> 0
                ptr = ptr + 1
            End While

            m_AlignedPointer = ptr
        End If
    End Sub

    Public ReadOnly Property Pointer As IntPtr
        Get
            Return m_AlignedPointer
        End Get
    End Property

#Region "IDisposable Support"
    ''' <summary>
    ''' Makes repeated Dispose calls do nothing.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If m_OriginalPointer <> System.IntPtr.Zero Then
                ' Frees the original allocation and zeroes both pointers, so Pointer returns zero
                ' after disposal.
                Marshal.FreeHGlobal(m_OriginalPointer)
                m_OriginalPointer = System.IntPtr.Zero
                m_AlignedPointer = System.IntPtr.Zero
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region

End Class
