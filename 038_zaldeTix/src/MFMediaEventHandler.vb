Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

''' <summary>
''' Pumps the events of an asynchronous transform. Each event that arrives on Media Foundation's
''' work queue is queued by type, and the next one is requested until the handler is disposed.
''' </summary>
Public Class MFMediaEventHandler
    Inherits VCBase
    Implements IMFAsyncCallback

    Private Const E_NOTIMPL As Integer = -2147467263

    Private m_Generator As IMFMediaEventGenerator
    Private m_Events As New Queue(Of MediaEventType)

    ''' <summary>
    ''' The generator is the transform itself, so its owner releases it.
    ''' </summary>
    Public Sub New(t As IMFTransform)
        m_Generator = CType(t, IMFMediaEventGenerator)
        Marshal.ThrowExceptionForHR(m_Generator.BeginGetEvent(Me, Nothing))
    End Sub

    ''' <summary>
    ''' Returns 0 when no event is queued.
    ''' </summary>
    Public Function GetNextEvent() As MediaEventType
        SyncLock m_Events
            If m_Events.Count > 0 Then
                Return m_Events.Dequeue
            End If
        End SyncLock
        Return 0
    End Function

    ''' <summary>
    ''' E_NOTIMPL asks for the default queue and flags.
    ''' </summary>
    Private Function GetParameters(ByRef pdwFlags As MFASync, ByRef pdwQueue As MFAsyncCallbackQueue) As Integer Implements IMFAsyncCallback.GetParameters
        Return E_NOTIMPL
    End Function

    Private Function Invoke(pAsyncResult As IMFAsyncResult) As Integer Implements IMFAsyncCallback.Invoke
        Dim gen = m_Generator
        If gen Is Nothing Then
            Return 0
        End If
        Dim evt As IMFMediaEvent = Nothing
        If gen.EndGetEvent(pAsyncResult, evt) = 0 Then
            Dim typ As MediaEventType = 0
            evt.GetType(typ)
            Marshal.ReleaseComObject(evt)
            SyncLock m_Events
                m_Events.Enqueue(typ)
            End SyncLock
            If m_Generator IsNot Nothing Then
                gen.BeginGetEvent(Me, Nothing)
            End If
        End If
        Return 0
    End Function

    Protected Overrides Sub DisposeInternal()
        m_Generator = Nothing
        MyBase.DisposeInternal()
    End Sub
End Class
