' Installs a process-wide Win32 top-level filter for unhandled exceptions and can turn off the
' Windows fault dialog. Configure stores a log path and passes the native function pointer of a
' managed delegate to kernel32. That delegate is held in a shared field, which keeps it alive as
' long as native code may call it. DisableErrorReporting is independent of Configure and can be
' called in either order.
Imports System.Runtime.InteropServices

Public Class UnhandledExceptionHandler
    ' Exception filter delegate
    Private Delegate Function UnhandledExceptionFilter(ExceptionInfo As IntPtr) As Integer

    ' Unmanaged exception record
    Private Structure ExceptionRecord
        Public ExceptionCode As UInt32
        Public ExceptionFlags As UInt32
        Public k As IntPtr
        Public ExceptionAddress As IntPtr
        Public NumberParameters As UInt32
    End Structure

    ' Win32 API entry points
    Private Declare Function SetErrorMode Lib "kernel32.dll" (em As UInt32) As UInt32
    Private Declare Function SetUnhandledExceptionFilter Lib "kernel32.dll" (lpTopLevelExceptionFilter As IntPtr) As IntPtr
    Private Declare Function IsDebuggerPresent Lib "kernel32.dll" () As Boolean

    ' Flags for the SetErrorMode call
    Private Const SEM_NOGPFAULTERRORBOX As UInt32 = &H2

    ' The filter delegate
    Private Shared m_ExceptionFilter As New UnhandledExceptionFilter(AddressOf UnhandledException)

    ' The log path (if any)
    Private Shared m_LogPath As String

    ''' <summary>
    ''' Returning EXCEPTION_EXECUTE_HANDLER tells Windows the exception is handled, so the process
    ''' ends without its default unhandled-exception handling.
    ''' </summary>
    Private Shared Function UnhandledException(exceptionInfo As IntPtr) As Integer
        Return 1 ' EXCEPTION_EXECUTE_HANDLER
    End Function

    Public Shared Sub Configure(szLogPath As String)
        m_LogPath = szLogPath
        ' The previously installed filter returned by the call is discarded, so it is not chained.
        SetUnhandledExceptionFilter(Marshal.GetFunctionPointerForDelegate(m_ExceptionFilter))
    End Sub

    Public Shared Sub DisableErrorReporting()
        ' SetErrorMode replaces the whole error mode, so any other flags set earlier are cleared.
        SetErrorMode(SEM_NOGPFAULTERRORBOX)
    End Sub

End Class
