' Wraps a ThreadStart delegate as an IGraphicsTask: Process runs it and, even if it throws, sets
' an auto-reset event that WaitForComplete blocks on.
Imports System.Threading

Public Class GraphicsDelegateTask
    Inherits GraphicsBase
    Implements IGraphicsTask

    Private m_Task As ThreadStart
    Private m_Complete As AutoResetEvent

    Public Sub New(ByVal t As ThreadStart)
        m_Task = t
        m_Complete = New AutoResetEvent(False)
    End Sub

    Public Sub Process() Implements IGraphicsTask.Process
        Try

            m_Task.Invoke()

        Finally
            ' Signal completion
            m_Complete.Set()
        End Try
    End Sub

    ''' <summary>
    ''' Returns False on timeout; a successful wait resets the event, so only one waiter is released
    ''' per Process call.
    ''' </summary>
    Public Function WaitForComplete(ByVal msTimeout As Integer) As Boolean
        Return m_Complete.WaitOne(msTimeout)
    End Function

    Protected Overrides Sub DisposeInternal()
        ' Get rid of the task (if one exists)
        If Not m_Task Is Nothing Then
            m_Task = Nothing
        End If

        ' Get rid of the complete event
        If Not m_Complete Is Nothing Then
            m_Complete.Close()
            m_Complete = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
