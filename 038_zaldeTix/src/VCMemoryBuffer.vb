''' <summary>
''' A memory-backed VCBuffer over a raw pointer. The length constructor allocates unmanaged memory
''' with AllocHGlobal and marks it owned, so DisposeInternal frees it. The pointer constructor wraps
''' memory owned elsewhere, which is never freed here. LockBuffer just returns the pointer and
''' UnlockBuffer does nothing. SetCurrentLength changes the reported length without resizing the
''' memory.
''' </summary>
Public Class VCMemoryBuffer
    Inherits VCBuffer

    Private m_Data As IntPtr
    Private m_Length As Integer
    Private m_OwnedPointer As Boolean = False

    Public Sub New(ByVal len As Integer)
        m_Data = System.Runtime.InteropServices.Marshal.AllocHGlobal(len)
        m_Length = len
        m_OwnedPointer = True
    End Sub
    Public Sub New(ByVal p As IntPtr, ByVal len As Integer)
        m_Data = p
        m_Length = len
        m_OwnedPointer = False
    End Sub

    Public Overrides ReadOnly Property CurrentLength() As Integer
        Get
            Return m_Length
        End Get
    End Property

    Public Overrides Sub UnlockBuffer()

    End Sub
    Public Overrides Sub SetCurrentLength(ByVal lng As Integer)
        m_Length = lng
    End Sub

    Public Overrides Function LockBuffer() As IntPtr
        Return m_Data
    End Function

    Protected Overrides Sub DisposeInternal()
        If m_OwnedPointer AndAlso m_Data <> IntPtr.Zero Then
            System.Runtime.InteropServices.Marshal.FreeHGlobal(m_Data)
            m_Data = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
