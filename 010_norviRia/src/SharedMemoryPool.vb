Imports System.Runtime.InteropServices
Imports System.Threading

''' <summary>
''' A named pool of fixed-size buffers in shared memory, for media passed between the host and the
''' node. The mapping starts with one header per buffer (lock flag, data length), so both processes
''' see which buffers are taken and how much each holds; a named mutex guards the flags.
''' </summary>
Public Class SharedMemoryPool
    Implements IDisposable

    Private Const HEADER_LENGTH As Integer = 8

    Private m_Name As String
    Private m_BufferLength As Integer
    Private m_Count As Integer
    Private m_Handle As IntPtr
    Private m_View As IntPtr
    Private m_Lock As Mutex
    Private m_Buffers() As SharedMemoryBuffer

    ''' <summary>
    ''' Creates a new pool under a generated name.
    ''' </summary>
    Public Sub New(ByVal bufferLength As Integer, ByVal count As Integer)
        Me.New("SharedMemoryPool_" & Guid.NewGuid().ToString("N"), bufferLength, count, True)
    End Sub

    ''' <summary>
    ''' Opens a pool the other process created.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal bufferLength As Integer, ByVal count As Integer)
        Me.New(name, bufferLength, count, False)
    End Sub

    Private Sub New(ByVal name As String, ByVal bufferLength As Integer, ByVal count As Integer, ByVal create As Boolean)
        m_Name = name
        m_BufferLength = bufferLength
        m_Count = count
        Dim total As Long = CLng(count) * (HEADER_LENGTH + bufferLength)
        If create Then
            m_Handle = Kernel32.CreateFileMapping(New IntPtr(-1), IntPtr.Zero, Kernel32.FileMapProtection.PageReadWrite, CUInt(total >> 32), CUInt(total And &HFFFFFFFFL), name)
        Else
            m_Handle = Kernel32.OpenFileMapping(Kernel32.FileMapAccess.FileMapAllAccess, False, name)
        End If
        If m_Handle = IntPtr.Zero Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        m_View = Kernel32.MapViewOfFile(m_Handle, Kernel32.FileMapAccess.FileMapAllAccess, 0, 0, New UIntPtr(CULng(total)))
        If m_View = IntPtr.Zero Then
            Throw New ComponentModel.Win32Exception(Marshal.GetLastWin32Error())
        End If
        m_Lock = New Mutex(False, name & "_Lock")
        ReDim m_Buffers(count - 1)
        For i As Integer = 0 To count - 1
            m_Buffers(i) = New SharedMemoryBuffer(Me, i, New IntPtr(m_View.ToInt64() + CLng(i) * HEADER_LENGTH), New IntPtr(m_View.ToInt64() + CLng(count) * HEADER_LENGTH + CLng(i) * bufferLength))
        Next
    End Sub

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

    ''' <summary>
    ''' Locks and returns the first free buffer, or Nothing when every buffer is taken.
    ''' </summary>
    Public Function GetFreeBuffer() As SharedMemoryBuffer
        m_Lock.WaitOne()
        Try
            For Each b In m_Buffers
                If Marshal.ReadInt32(b.Header) = 0 Then
                    Marshal.WriteInt32(b.Header, 1)
                    Return b
                End If
            Next
        Finally
            m_Lock.ReleaseMutex()
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing for an index outside the pool.
    ''' </summary>
    Public Function GetBufferByIndex(ByVal index As Integer) As SharedMemoryBuffer
        If index < 0 OrElse index >= m_Count Then Return Nothing
        Return m_Buffers(index)
    End Function

    Friend Sub Unlock(ByVal b As SharedMemoryBuffer)
        m_Lock.WaitOne()
        Try
            Marshal.WriteInt32(b.Header, 0)
        Finally
            m_Lock.ReleaseMutex()
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_View <> IntPtr.Zero Then
            Kernel32.UnmapViewOfFile(m_View)
            m_View = IntPtr.Zero
        End If
        If m_Handle <> IntPtr.Zero Then
            Kernel32.CloseHandle(m_Handle)
            m_Handle = IntPtr.Zero
        End If
        If m_Lock IsNot Nothing Then
            m_Lock.Dispose()
            m_Lock = Nothing
        End If
    End Sub
End Class

Public Class SharedMemoryBuffer
    Private m_Pool As SharedMemoryPool
    Private m_Index As Integer
    Private m_Header As IntPtr
    Private m_Data As IntPtr

    Friend Sub New(ByVal pool As SharedMemoryPool, ByVal index As Integer, ByVal header As IntPtr, ByVal data As IntPtr)
        m_Pool = pool
        m_Index = index
        m_Header = header
        m_Data = data
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return m_Index
        End Get
    End Property

    Public ReadOnly Property Data As IntPtr
        Get
            Return m_Data
        End Get
    End Property

    Friend ReadOnly Property Header As IntPtr
        Get
            Return m_Header
        End Get
    End Property

    ''' <summary>
    ''' Kept in the shared header, so the other process reads the length this one wrote.
    ''' </summary>
    Public Property DataLength As Integer
        Get
            Return Marshal.ReadInt32(m_Header, 4)
        End Get
        Set(value As Integer)
            Marshal.WriteInt32(m_Header, 4, value)
        End Set
    End Property

    Public Sub Unlock()
        m_Pool.Unlock(Me)
    End Sub
End Class
