' Allocates unmanaged memory with room to spare and exposes a pointer rounded up to the requested
' alignment, keeping the raw pointer so Dispose can free the whole block.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Friend Class AlignedMemory
    Implements IDisposable

    Private m_OriginalPointer As IntPtr
    Private m_AlignedPointer As IntPtr
    Private disposedValue As Boolean

    Public Sub New(ByVal len As Integer, ByVal alignment As Integer)
        ' Over-allocating by the alignment leaves room for the rounding below: an address of 4100
        ' with alignment 4096 moves to 8192, 4092 bytes in, still within the extra 4096.
        m_OriginalPointer = Marshal.AllocHGlobal(len + alignment)
        If alignment = 0 Then
            m_AlignedPointer = m_OriginalPointer
        Else
            Dim address As Long = 0
            ' The pointer is read as 64 or 32 bits to match the process.
            If IntPtr.Size = 8 Then
                address = m_OriginalPointer.ToInt64
            Else
                address = m_OriginalPointer.ToInt32
            End If
            While address Mod alignment <> 0
                address += 1
            End While
            m_AlignedPointer = New IntPtr(address)
        End If
    End Sub

    Public ReadOnly Property Pointer As IntPtr
        Get
            Return m_AlignedPointer
        End Get
    End Property

    Public ReadOnly Property Original As IntPtr
        Get
            Return m_OriginalPointer
        End Get
    End Property

    ''' <summary>
    ''' True when rounding moved the pointer off the start of the allocation.
    ''' </summary>
    Public Function IsOffset() As Boolean
        If m_AlignedPointer <> m_OriginalPointer Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Frees the original block once and zeroes both pointers, so Pointer returns IntPtr.Zero
    ''' afterwards.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue AndAlso m_OriginalPointer <> IntPtr.Zero Then
            Marshal.FreeHGlobal(m_OriginalPointer)
            m_OriginalPointer = IntPtr.Zero
            m_AlignedPointer = IntPtr.Zero
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
