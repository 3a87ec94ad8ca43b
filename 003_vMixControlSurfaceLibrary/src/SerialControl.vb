' Drives a serial device from one background thread that opens the named port, configures it, and
' then alternates between sending queued text and blocking until the port reports input. Callers
' queue lines with WriteLine. They receive each carriage-return-terminated line through the
' LineRead event and read its text from ReadBuffer before the worker clears it. Three lock objects
' guard separate pieces of shared state: the outgoing text, the stream, and the wait decision.
' WriteLine uses the wait lock to tell whether it must cancel a blocking wait so its text can go
' out. Failures close the port, and the loop reopens it after a pause.
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports System.Threading
Imports System.Management
Imports System.ComponentModel


Public Class SerialControl
    Implements IDisposable

    ''' <summary>
    ''' Applied to the DCB when the port is opened, so the device must use the same speed.
    ''' </summary>
    Private Const BAUD_RATE As Integer = 57600 ' Speed (Baud) of the serial port

    Private Enum WaitState
        [Error] = 0
        Read = 1
        Write = 2
    End Enum

    ''' <summary>
    ''' Every event is raised on the worker thread, and any exception a handler throws is discarded.
    ''' </summary>
    Public Event LineRead(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Connected(ByVal sender As Object, ByVal e As EventArgs)
    Public Event Message(ByVal sender As Object, ByVal e As SerialControlMessageEventArgs)

    Private m_COMPort As String

    Private m_Handle As SafeFileHandle
    Private m_Stream As Stream
    Private m_Thread As Thread
    ''' <summary>
    ''' Checked once per loop pass, so a pass blocked in WaitCommEvent sees it only after CancelIo
    ''' aborts the wait.
    ''' </summary>
    Private m_ExitThread As Boolean = False
    Private m_ReadBuffer As StringBuilder = New StringBuilder
    Private m_WriteBuffer As StringBuilder = New StringBuilder
    ''' <summary>
    ''' Set when any byte has been read since the port was opened and cleared by CloseHandle. Writes
    ''' are held back while it is False, so nothing, not even the connect-time "Ping", is sent until
    ''' the device has spoken first.
    ''' </summary>
    Private m_ReadReady As Boolean = False

    Public ReadOnly Property ReadBuffer As StringBuilder
        Get
            Return m_ReadBuffer
        End Get
    End Property

    Public Sub New(ByVal comPort As String)

        m_COMPort = comPort
        ' FindCOMPort returns Nothing when no device matches, so that case is rejected here before
        ' any thread starts.
        If String.IsNullOrEmpty(m_COMPort) Then
            Throw New SerialControlException("Device not found")
        End If

        m_Thread = New Thread(AddressOf _Thread)
        ' A background thread does not keep the process alive if Dispose is never called.
        m_Thread.IsBackground = True
        m_Thread.Start()

    End Sub

    Private Sub _Thread()

        Dim newState As WaitState
        Dim dwError As Integer = 0

        ' Holds 256 bytes, the most one read can return.
        Dim buffer(255) As Byte

        While Not m_ExitThread

            Try
                ' Create a handle from the COM port
                If m_Handle Is Nothing Then

                    ' Share mode 0 opens the port exclusively, and flags 0 make the handle
                    ' non-overlapped. WaitCommEvent and reads therefore block this thread, and
                    ' other threads can only interrupt them with CancelIoEx.
                    m_Handle = UnmanagedSerial.CreateFile("\\.\" & m_COMPort, UnmanagedSerial.FileAccess.GenericRead Or UnmanagedSerial.FileAccess.GenericWrite, 0, IntPtr.Zero, UnmanagedSerial.FileMode.OpenExisting, 0, IntPtr.Zero)

                    ' CloseHandle sets m_Handle to Nothing, so the check below skips stream setup
                    ' and the next pass sleeps 3 s and retries.
                    If m_Handle.IsInvalid Then
                        CloseHandle()
                    Else
                        ' Prepare the device
                        Dim dcb As New UnmanagedSerial.DCB
                        ' Win32 requires DCBlength to hold the structure's size.
                        dcb.DCBlength = CUInt(Marshal.SizeOf(dcb))
                        dcb.BaudRate = BAUD_RATE
                        dcb.ByteSize = 8
                        ' Example: SetDcbFlag(dcb, 4, 1) shifts 1 to 16 and clears mask 3<<4 = 48.
                        ' It then ORs in 16, so the two-bit field at bits 4 and 5 holds 1. Flag 0
                        ' sets bit 0 alone.
                        UnmanagedSerial.SetDcbFlag(dcb, 0, 1)
                        UnmanagedSerial.SetDcbFlag(dcb, 4, 1)
                        If Not UnmanagedSerial.SetCommState(m_Handle, dcb) Then
                            dwError = Marshal.GetLastWin32Error
                            CloseHandle()
                        Else
                            Dim nTimeouts As New UnmanagedSerial.COMMTIMEOUTS
                            ' A maximum interval with zero total timeouts makes a read return at
                            ' once with whatever bytes are buffered, possibly none, so Read never
                            ' blocks after WaitCommEvent.
                            nTimeouts.ReadIntervalTimeout = UInt32.MaxValue
                            ' Each configuration failure closes the handle, which leaves m_Handle
                            ' as Nothing, so no stream is created and the port is retried later.
                            If Not UnmanagedSerial.SetCommTimeouts(m_Handle, nTimeouts) Then
                                dwError = Marshal.GetLastWin32Error
                                CloseHandle()
                            ElseIf Not UnmanagedSerial.SetCommMask(m_Handle, 1) Then
                                dwError = Marshal.GetLastWin32Error
                                CloseHandle()
                            End If
                        End If

                    End If

                    If Not m_Handle Is Nothing Then

                        ' Reads and writes go through this stream, while WaitCommEvent and
                        ' CancelIoEx use the raw handle.
                        m_Stream = New FileStream(m_Handle, IO.FileAccess.ReadWrite)

                        OnConnected()

                        m_WriteBuffer.AppendLine("Ping")

                    End If

                End If

                If Not m_Stream Is Nothing Then

                    ' Pending text goes out at the top of a pass, including the pass that follows
                    ' a Write decision below.
                    If m_ReadReady Then
                        WriteInternal()
                    End If

                    Dim dwNoOfChars As UInteger = 0

                    newState = WaitState.Error

                    ' The wait lock stays held through the blocking WaitCommEvent. When WriteLine
                    ' cannot take it, the worker may be blocked and needs cancelling.
                    SyncLock m_WaitSync
                        If (m_WriteBuffer.Length > 0 And m_ReadReady) Then
                            newState = WaitState.Write
                        ElseIf UnmanagedSerial.WaitCommEvent(m_Handle, dwNoOfChars, IntPtr.Zero) Then
                            newState = WaitState.Read
                        Else
                            newState = WaitState.Error
                        End If
                    End SyncLock

                    ' A Write decision does nothing here; the loop simply returns to WriteInternal
                    ' above.
                    If newState = WaitState.Read Then
                        ReadInternal(buffer)
                    ElseIf newState = WaitState.Error Then
                        dwError = Marshal.GetLastWin32Error
                        ' CancelIoEx from WriteLine or Dispose aborts the wait this way, and the
                        ' pass ends quietly so the loop can write or exit.
                        If dwError = 995 Then ' ERROR_OPERATION_ABORTED - Expected error when the port is closed/dies
                        Else
                            Throw New SerialControlException("WaitCommEventError: " & dwError)
                        End If
                    End If

                Else
                    Thread.Sleep(3000)

                End If

            Catch ex As Exception
                ' Any failure is reported, the port is closed, and after 5 s the next pass reopens
                ' it because m_Handle is Nothing.
                OnMessage("Error: " & ex.ToString)
                CloseHandle()
                Thread.Sleep(5000)

            End Try

        End While
        ' Reached only after m_ExitThread is seen, so the worker itself releases the port.
        CloseHandle()

    End Sub

    Public ReadOnly Property WriteBufferLength As Integer
        Get
            Return m_WriteBuffer.Length
        End Get
    End Property

    ''' <summary>
    ''' Example: bytes "OK" CR LF append "OK", raise LineRead at the CR, then clear the buffer; the
    ''' LF is dropped.
    ''' </summary>
    Private Sub ReadInternal(ByVal buffer() As Byte)
        Dim dwBytesRead As Integer = 0

        SyncLock m_StreamSync
            ' Returns immediately under the timeouts set at open and may return 0 bytes.
            dwBytesRead = m_Stream.Read(buffer, 0, buffer.Length)
        End SyncLock

        If dwBytesRead > 0 Then
            m_ReadReady = True

            For i = 0 To dwBytesRead - 1
                Dim b As Byte = buffer(i)
                If Not b = 10 And Not b = 13 Then
                    m_ReadBuffer.Append(Chr(b))
                End If
                ' Handlers must copy ReadBuffer during the event, since it is emptied right after.
                If b = 13 Then
                    OnLineRead()
                    m_ReadBuffer.Length = 0

                End If
            Next

        End If
    End Sub

    Private Sub WriteInternal()
        If m_WriteBuffer.Length > 0 Then

            Dim buffer As Byte() = Nothing

            SyncLock m_WriteBufferSync
                ' Copying and clearing under one lock keeps text that WriteLine appends
                ' concurrently from being lost between the two steps. ASCII encoding turns
                ' non-ASCII characters into '?'.
                buffer = Encoding.ASCII.GetBytes(m_WriteBuffer.ToString())
                m_WriteBuffer.Length = 0
            End SyncLock

            ' Holding the stream lock stops WriteLine's CancelIo from aborting this write.
            SyncLock m_StreamSync
                m_Stream.Write(buffer, 0, buffer.Length)
                m_Stream.Flush()
            End SyncLock

        End If
    End Sub

    Private Sub OnConnected()
        Try
            RaiseEvent Connected(Me, EventArgs.Empty)
        Catch ex As Exception
            ' Throw away. The receiver generated an exception.
        End Try
    End Sub

    Private Sub OnLineRead()
        Try
            RaiseEvent LineRead(Me, EventArgs.Empty)
        Catch ex As Exception
            ' Throw away. The receiver generated an exception.
        End Try
    End Sub

    Private Sub OnMessage(ByVal message As String)
        Try
            RaiseEvent Message(Me, New SerialControlMessageEventArgs(message))
        Catch ex As Exception
            ' Throw away. The receiver generated an exception.
        End Try
    End Sub

    ''' <summary>
    ''' Each reference is checked for Nothing, so a repeated call only raises Message again.
    ''' Clearing m_ReadReady means writes after a reopen wait until the device speaks again.
    ''' </summary>
    Private Sub CloseHandle()

        Try

            If Not m_Stream Is Nothing Then
                m_Stream.Close()
                m_Stream = Nothing
            End If
            If Not m_Handle Is Nothing Then
                If m_Handle.IsInvalid Then
                    m_Handle = Nothing
                Else
                    If Not m_Handle.IsClosed Then
                        m_Handle.Close()
                    End If
                End If
                m_Handle = Nothing
            End If
            OnMessage("CloseHandle")
        Catch ex As Exception
            ' If closing throws, the references are still dropped so the next pass opens a fresh
            ' handle.
            m_Handle = Nothing
            m_Stream = Nothing
        End Try
        m_ReadReady = False

    End Sub

    ''' <summary>
    ''' Queries WMI for serial ports and returns the DeviceID of the first whose Caption starts with
    ''' deviceName, or Nothing if none does.
    ''' </summary>
    Public Shared Function FindCOMPort(ByVal deviceName As String) As String

        Using searcher As ManagementClass = New ManagementClass("Win32_SerialPort")
            For Each queryObj As ManagementObject In searcher.GetInstances
                Dim s As String = CStr(queryObj("Caption"))
                If Not String.IsNullOrEmpty(s) Then
                    If s.StartsWith(deviceName) Then
                        Return CStr(queryObj("DeviceID"))
                    End If
                End If
            Next
        End Using
        Return Nothing

    End Function

    ''' <summary>
    ''' Safe to call from any thread. Text is appended with a newline and sent by the worker on its
    ''' next pass.
    ''' </summary>
    Public Sub WriteLine(ByVal cmd As String)
        SyncLock m_WriteBufferSync
            m_WriteBuffer.AppendLine(cmd)
        End SyncLock
        ' Taking the lock means the worker is not inside its wait, and holding it keeps the worker
        ' from starting one until the text is queued.
        Dim waitFree As Boolean = Monitor.TryEnter(m_WaitSync)
        Do While Not waitFree
            ' Cancels only while the stream lock is free, so a read or write in progress is not
            ' aborted.
            If Monitor.TryEnter(m_StreamSync) Then
                Try
                    CancelIo()
                Finally
                    Monitor.Exit(m_StreamSync)
                End Try

            End If
            ' A cancel issued before the wait has begun does not end it, so it is repeated
            ' while the worker still holds the wait lock and has queued text it may send.
            If Not m_ReadReady OrElse m_WriteBuffer.Length = 0 OrElse m_Stream Is Nothing Then
                Exit Do
            End If
            ' Retries every 10 ms until the worker leaves its wait or the exit condition above
            ' holds.
            waitFree = Monitor.TryEnter(m_WaitSync, 10)
        Loop
        If waitFree Then
            Monitor.Exit(m_WaitSync)
        End If
    End Sub

    Private Sub CancelIo()
        ' A local copy is used because the worker may set m_Handle to Nothing at any moment.
        Dim h = m_Handle
        If Not h Is Nothing Then
            If Not h.IsInvalid And Not h.IsClosed Then
                UnmanagedSerial.CancelIoEx(h, IntPtr.Zero)
            End If
        End If
    End Sub

    ''' <summary>
    ''' These three instances serve only as lock identities for SyncLock and Monitor.
    ''' </summary>
    Private m_WriteBufferSync As New LockObject
    Private m_StreamSync As New LockObject
    Private m_WaitSync As New LockObject

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            Try
                If Not m_Thread Is Nothing Then
                    ' The exit flag is set before cancelling, so the aborted WaitCommEvent returns
                    ' and the loop sees the flag. Join waits at most one second.
                    m_ExitThread = True
                    CancelIo()
                    m_Thread.Join(1000)
                End If
            Catch ex As Exception

            End Try

        End If
        ' Set even when shutdown throws, so a second Dispose does nothing.
        Me.disposedValue = True
    End Sub

    '' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class

''' <summary>
''' Thrown by the constructor for a missing port and inside the worker loop, where the Catch turns
''' it into a Message.
''' </summary>
Friend Class SerialControlException
    Inherits Exception

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

End Class

''' <summary>
''' Carries the text of the Message event, such as error reports and close notices.
''' </summary>
Public Class SerialControlMessageEventArgs
    Inherits EventArgs

    Private m_Message As String

    Public Sub New(ByVal message As String)
        m_Message = message
    End Sub

    Public ReadOnly Property Message As String
        Get
            Return m_Message
        End Get
    End Property

End Class

''' <summary>
''' Has no members; each instance is used only as a distinct object to lock on.
''' </summary>
Friend Class LockObject

End Class

''' <summary>
''' Win32 declarations and helpers used to open, configure, wait on and cancel the serial handle.
''' </summary>
Public Class UnmanagedSerial

    ''' <summary>
    ''' Sequential layout matches the Win32 DCB field order; Flags packs that structure's bitfields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure DCB
        Public DCBlength As UInteger
        Public BaudRate As UInteger
        Public Flags As UInteger
        Public wReserved As UShort
        Public XonLim As UShort
        Public XoffLim As UShort
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBits As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public wReserved1 As UShort
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure COMMTIMEOUTS
        Public ReadIntervalTimeout As UInteger
        Public ReadTotalTimeoutMultiplier As UInteger
        Public ReadTotalTimeoutConstant As UInteger
        Public WriteTotalTimeoutMultiplier As UInteger
        Public WriteTotalTimeoutConstant As UInteger
    End Structure

    <Flags>
    Public Enum FileAccess
        GenericRead = &H80000000
        GenericWrite = &H40000000
    End Enum

    Public Enum FileMode
        OpenExisting = 3
    End Enum

    ''' <summary>
    ''' SetLastError lets callers read the failure code with Marshal.GetLastWin32Error, and a failed
    ''' open yields an invalid handle rather than Nothing.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="CreateFile", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function CreateFile(lpFileName As String, dwDesiredAccess As FileAccess, dwShareMode As Integer, lpSecurityAttributes As IntPtr, dwCreationDisposition As FileMode, dwFlagsAndAttributes As Integer, hTemplateFile As IntPtr) As SafeFileHandle
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetCommState(hFile As SafeFileHandle, ByRef lpDCB As DCB) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetCommTimeouts(hFile As SafeFileHandle, ByRef lpCommTimeouts As COMMTIMEOUTS) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function WaitCommEvent(hFile As SafeFileHandle, ByRef lpEvtMask As UInteger, lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="SetCommMask", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function SetCommMask(ByVal hFile As SafeFileHandle, ByVal dwEvtMask As UInteger) As Boolean
    End Function

    ''' <summary>
    ''' Shifts setting to bit whichFlag, clears that field's bits in Flags, then ORs the value in.
    ''' </summary>
    Public Shared Sub SetDcbFlag(ByRef dcb As DCB, ByVal whichFlag As Integer, ByVal [setting] As UInteger)
        [setting] <<= whichFlag
        Dim i As UInteger
        ' Positions 4 and 12 take a two-bit mask, and position 15 takes 17 one-bits covering bits
        ' 15 to 31. Any other position is a single bit.
        If ((whichFlag = 4) OrElse (whichFlag = 12)) Then
            i = CType(3, UInteger)
        ElseIf (whichFlag = 15) Then
            i = CType(131071, UInteger)
        Else
            i = CType(1, UInteger)
        End If
        dcb.Flags = dcb.Flags And Not (i << whichFlag)
        dcb.Flags = dcb.Flags Or [setting]
    End Sub

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function CancelSynchronousIo(hThread As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Public Shared Function CancelIoEx(ByVal hFile As SafeFileHandle, ByVal lpOverlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function OpenThread(ByVal dwDesiredAccess As ThreadAccess, ByVal bInheritHandle As Boolean, ByVal dwThreadId As UInteger) As IntPtr
    End Function

    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentThreadId() As UInteger
    End Function

    ''' <summary>
    ''' Access-right bits passed to OpenThread, combinable with Or.
    ''' </summary>
    Public Enum ThreadAccess As UInteger
        DELETE = &H10000
        READ_CONTROL = &H20000
        WRITE_DAC = &H40000
        WRITE_OWNER = &H80000
        SYNCHRONIZE = &H100000

        THREAD_DIRECT_IMPERSONATION = &H200
        THREAD_GET_CONTEXT = &H8
        THREAD_IMPERSONATE = &H100
        THREAD_QUERY_INFORMATION = &H40
        THREAD_QUERY_LIMITED_INFORMATION = &H800
        THREAD_SET_CONTEXT = &H10
        THREAD_SET_INFORMATION = &H20
        THREAD_SET_LIMITED_INFORMATION = &H400
        THREAD_SET_THREAD_TOKEN = &H80
        THREAD_SUSPEND_RESUME = &H2
        THREAD_TERMINATE = &H1
    End Enum

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(ByVal pHandle As IntPtr) As Boolean
    End Function

End Class
