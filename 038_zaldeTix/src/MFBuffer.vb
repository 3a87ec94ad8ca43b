' Wraps a Media Foundation IMFMediaBuffer as a VCBuffer. Lock, unlock and length calls are
' forwarded to the native buffer, and dispose releases the COM reference the wrapper holds.
Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

Public Class MFBuffer
    Inherits VCBuffer
    Protected m_Buffer As IMFMediaBuffer
    Public ReadOnly Property NativeBuffer As IMFMediaBuffer
        Get
            Return m_Buffer
        End Get
    End Property


    Public Overrides ReadOnly Property CurrentLength As Integer
        Get
            Dim actual As Integer
            m_Buffer.GetCurrentLength(actual)
            Return actual
        End Get
    End Property


    Public Sub New(b As IMFMediaBuffer)
        m_Buffer = b
    End Sub

    Public Overrides Sub UnlockBuffer()
        m_Buffer.Unlock()

    End Sub
    Public Overrides Function LockBuffer() As IntPtr
        Dim pResult As IntPtr
        Dim maxLen As Integer = 0
        Dim len As Integer = 0
        ' Lock returns the data pointer along with the maximum and current lengths, but only the
        ' pointer is passed on. Each LockBuffer call must be paired with an UnlockBuffer call.
        m_Buffer.Lock(pResult, maxLen, len)

        Return pResult
    End Function

    Public Overrides Sub SetCurrentLength(l As Integer)
        m_Buffer.SetCurrentLength(l)
    End Sub


    Protected Overrides Sub DisposeInternal()
        If m_Buffer IsNot Nothing Then
            ' The wrapper owns this reference. Clearing the field afterwards makes a second
            ' dispose do nothing.
            Marshal.ReleaseComObject(m_Buffer)
            m_Buffer = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
