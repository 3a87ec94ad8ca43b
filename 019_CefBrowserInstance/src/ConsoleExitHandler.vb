' Registers a native console control handler on construction and turns every control signal,
' Ctrl+C, Break, close, logoff or shutdown, into the ConsoleExiting event.
Imports System
Imports System.Runtime.InteropServices

Public Class ConsoleExitHandler

    Protected Enum CtrlType
        CTRL_C_EVENT = 0
        CTRL_BREAK_EVENT = 1
        CTRL_CLOSE_EVENT = 2
        CTRL_LOGOFF_EVENT = 5
        CTRL_SHUTDOWN_EVENT = 6
    End Enum

    Private Delegate Function ConsoleEventHandler(sig As CtrlType) As Boolean
    <DllImport("Kernel32")> _
    Private Shared Function SetConsoleCtrlHandler(handler As ConsoleEventHandler, add As Boolean) As Boolean
    End Function

    Public Event ConsoleExiting(sender As Object, e As EventArgs)
    ''' <summary>
    ''' The field keeps the delegate reachable, since native code holds a pointer to it that garbage
    ''' collection can't see.
    ''' </summary>
    Private m_Handler As ConsoleEventHandler

    Protected Function OnConsoleEvent(sig As CtrlType) As Boolean

        RaiseEvent ConsoleExiting(Me, EventArgs.Empty)
        Return True

    End Function

    Public Sub New()

        m_Handler = New ConsoleEventHandler(AddressOf OnConsoleEvent)
        SetConsoleCtrlHandler(m_Handler, True)

    End Sub

End Class
