' Shared base for a two-process frame relay. A named pipe carries UTF-8 text commands and small
' binary frame headers, while a 32 MB named shared-memory section, named "ndinode" plus the pipe
' name, carries frame payloads. Headers are built in the 1 MB m_Buffer through a BinaryWriter or
' BinaryReader over one MemoryStream and are sent with WriteBytes. The creating side must call
' SetupMapping(True) before the other side opens the section.
Imports System.Threading
Imports System.IO.Pipes
Imports System.IO
Imports System.Text

Public Class NDINodeBase
    Implements System.IDisposable

    ''' <summary>
    ''' A header holds a 4-byte type, an 8-byte timecode, eight 4-byte values and a 1-byte flag,
    ''' which is 45 bytes. It is sent as 48. The reply size tells the other side apart: 48 means a
    ''' frame and 8 means no frame.
    ''' </summary>
    Public Const FRAME_LENGTH As Integer = 12 * 4
    Public Const NULL_FRAME_LENGTH As Integer = 2 * 4
    ''' <summary>
    ''' 33,554,432 bytes, which is both the section size and the largest payload ever copied into
    ''' it.
    ''' </summary>
    Public Const MAX_FRAME_SIZE As Integer = 32 * 1024 * 1024
    Public Const TIMEOUT As Integer = 5000

    Protected m_Stream As PipeStream
    Protected m_Buffer As Byte()
    Protected m_BufferStream As MemoryStream
    Protected m_BinaryWriter As BinaryWriter
    Protected m_BinaryReader As BinaryReader

    Protected m_Handle As IntPtr = IntPtr.Zero
    Protected m_Data As IntPtr = IntPtr.Zero
    Protected m_Length As Integer = 0

    Protected Sub SetupMapping(ByVal create As Boolean, ByVal pipeName As String)
        m_Length = MAX_FRAME_SIZE
        If create Then
            ' Passing −1 as the file handle backs the section with the page file instead of a disk
            ' file.
            m_Handle = Kernel32.CreateFileMapping(CType(-1, IntPtr), 0, Kernel32.FileMapProtection.PageReadWrite, 0, m_Length, "ndinode" + pipeName)
        Else
            m_Handle = Kernel32.OpenFileMapping(31, False, "ndinode" + pipeName)
        End If
        ' Maps the whole section. m_Data is the address that both processes read and write.
        m_Data = Kernel32.MapViewOfFile(m_Handle, Kernel32.FileMapAccess.FileMapAllAccess, 0, 0, m_Length)
    End Sub

    Public Sub New()
        ' The MemoryStream wraps a fixed array and cannot grow. The writer and reader share its
        ' position, so callers reset Position to 0 before each header.
        m_Buffer = New Byte(1024 * 1024 - 1) {}
        m_BufferStream = New MemoryStream(m_Buffer)
        m_BinaryWriter = New BinaryWriter(m_BufferStream)
        m_BinaryReader = New BinaryReader(m_BufferStream)
    End Sub

    Protected Sub WriteString(ByVal value As String)
        ' Locking the stream keeps messages from different threads from interleaving. When the
        ' pipe is disconnected, the text is silently dropped.
        SyncLock m_Stream
            If (m_Stream.IsConnected = True) Then
                Dim bytes() As Byte = Encoding.UTF8.GetBytes(value)
                m_Stream.Write(bytes, 0, bytes.Length)
            End If
        End SyncLock
    End Sub

    Protected Sub WriteBytes(ByVal length As Integer)
        SyncLock m_Stream
            m_Stream.Write(m_Buffer, 0, length)
        End SyncLock
    End Sub

    Protected Function ReadBytes() As Integer
        ' A return of 0 means the pipe closed.
        Return m_Stream.Read(m_Buffer, 0, m_Buffer.Length)
    End Function

    ''' <summary>
    ''' Returns Nothing when the pipe is disconnected or the read returns no bytes.
    ''' </summary>
    Protected Function ReadString() As String
        If (m_Stream.IsConnected) Then
            Dim bytes As Integer = m_Stream.Read(m_Buffer, 0, m_Buffer.Length)
            If bytes > 0 Then
                Return Encoding.UTF8.GetString(m_Buffer, 0, bytes)
            End If
        End If

        Return Nothing
    End Function

#Region "IDisposable Support"
    ''' <summary>
    ''' Releases the pipe and buffers first, then unmaps the view before closing the section handle.
    ''' </summary>
    Protected Overridable Sub DisposeInternal()
        If m_Stream IsNot Nothing Then
            m_Stream.Dispose()
            m_Stream = Nothing
        End If

        m_BinaryWriter = Nothing
        m_BinaryReader = Nothing

        If m_BufferStream IsNot Nothing Then
            m_BufferStream.Dispose()
        End If
        m_Buffer = Nothing

        If m_Data <> IntPtr.Zero Then
            Kernel32.UnmapViewOfFile(m_Data)
            m_Data = IntPtr.Zero
        End If

        If m_Handle <> IntPtr.Zero Then
            Kernel32.CloseHandle(m_Handle)
            m_Handle = IntPtr.Zero
        End If
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag makes a second Dispose do nothing.
        If Not Me.disposedValue Then
            DisposeInternal()
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region

End Class
