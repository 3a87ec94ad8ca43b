' Holds a raw surface or texture pointer as a VCBuffer. LockBuffer hands back the pointer itself,
' the length and unlock members do nothing, and dispose releases the single reference taken when
' the pointer was obtained.
Imports System.Runtime.InteropServices

Public Class MFD3DBuffer
    Inherits VCBuffer

    Protected m_Surface As IntPtr
    Public Sub New(p As IntPtr)
        m_Surface = p
    End Sub

    Public Overrides ReadOnly Property CurrentLength As Integer
        Get
            ' A surface has no byte length here, so callers always see zero.
            Return 0
        End Get
    End Property

    Public Overrides Sub UnlockBuffer()

    End Sub

    Public Overrides Sub SetCurrentLength(lng As Integer)

    End Sub

    Public Overrides Function LockBuffer() As IntPtr
        Return m_Surface
    End Function

    Protected Overrides Sub DisposeInternal()
        If m_Surface <> IntPtr.Zero Then
            Marshal.Release(m_Surface)
            m_Surface = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
