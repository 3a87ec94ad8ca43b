Public Enum SharedSurfaceFormat
    ARGB
End Enum

''' <summary>
''' A frame buffer that another process can read under the same name. LockBits returns the pixels,
''' or IntPtr.Zero when the reader holds the lock for too long; UnlockBits must follow on the same thread.
''' </summary>
Public MustInherit Class SharedSurface

    Protected m_Stride As Integer

    Public ReadOnly Property Stride As Integer
        Get
            Return m_Stride
        End Get
    End Property

    Public MustOverride Function LockBits() As IntPtr
    Public MustOverride Sub UnlockBits()

End Class

''' <summary>
''' A shared surface in a named file mapping of Stride x Height bytes, guarded by the named mutex
''' "name_Lock". The reader opens both under the name that TextureReady carries.
''' </summary>
Public Class MMSharedSurface
    Inherits SharedSurface

    Private Const LOCK_TIMEOUT As Integer = 100

    Private m_Handle As IntPtr
    Private m_View As IntPtr
    Private m_Lock As Threading.Mutex

    Public Shared Function Create(name As String, size As Size, stride As Integer, format As SharedSurfaceFormat) As MMSharedSurface
        Dim s As New MMSharedSurface
        Dim length As UInteger = CUInt(stride * size.Height)
        s.m_Stride = stride
        s.m_Handle = Kernel32.CreateFileMapping(New IntPtr(-1), IntPtr.Zero, Kernel32.FileMapProtection.PageReadWrite, 0, length, name)
        If s.m_Handle = IntPtr.Zero Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        s.m_View = Kernel32.MapViewOfFile(s.m_Handle, Kernel32.FileMapAccess.FileMapAllAccess, 0, 0, New UIntPtr(length))
        If s.m_View = IntPtr.Zero Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        s.m_Lock = New Threading.Mutex(False, name & "_Lock")
        Return s
    End Function

    Public Overrides Function LockBits() As IntPtr
        If m_Lock.WaitOne(LOCK_TIMEOUT) Then
            Return m_View
        End If
        Return IntPtr.Zero
    End Function

    Public Overrides Sub UnlockBits()
        m_Lock.ReleaseMutex()
    End Sub

End Class
