' Manages a fixed set of frames. Each frame is registered once, gets its Pool back-reference, and
' goes into both an ownership list and a free queue. GetFrame takes a frame from the free queue
' and calls AddRef on it. ReturnFrame requeues only frames this pool owns. WaitForFrame polls the
' free count, and ReleaseTimestamp and disposal call Release on owned frames.
Imports System.Threading

Public Class VCFramePool
    Inherits VCBase

    Protected m_Frames As New List(Of VCFrame)
    Private m_Queue As New Queue(Of VCFrame)

    Public Sub New(frames() As VCFrame)

        For i = 0 To frames.Length - 1
            AddToPool(frames(i))
        Next

    End Sub

    Public Sub AddToPool(f As VCFrame)
        ' The back-reference is set before the frame is queued.
        f.Pool = Me
        SyncLock (m_Frames)
            m_Frames.Add(f)
        End SyncLock

        SyncLock m_Queue
            m_Queue.Enqueue(f)
        End SyncLock
    End Sub

    Public Function GetFrame() As VCFrame
        SyncLock m_Queue
            If (m_Queue.Count > 0) Then
                Dim f As VCFrame = m_Queue.Dequeue()
                ' The caller receives a frame that has already been AddRef'd, and Nothing when no
                ' frame is free.
                f.AddRef()
                Return f
            End If

            Return Nothing
        End SyncLock
    End Function


    Public Function WaitForFrame(timeout As Integer, cancel As IVCWaitToken) As Boolean
        ' A free frame returns True at once, before the cancel token is looked at.
        If QueueCount > 0 Then Return True

        If (cancel Is Nothing) Then
            cancel = m_NullToken
        End If

        ' The timeout is in milliseconds and drops by 2 per sleep: a timeout of 5 gives sleeps at
        ' 5, 3 and 1, so about 6 ms of polling before False.
        Do While (timeout > 0 And Not cancel.IsCancelled())
            Thread.Sleep(2)
            timeout = timeout - 2
            If (QueueCount > 0) Then
                Return True
            End If
        Loop

        Return False
    End Function


    Public Overridable Sub ReturnFrame(f As VCFrame)
        If (m_Frames.Contains(f)) Then
            SyncLock m_Queue
                m_Queue.Enqueue(f)
            End SyncLock
            Return
        End If

        ' A frame from another pool throws here instead of being queued.
        Throw New VCException("Frame does not belong to this Pool.")
    End Sub

    Public ReadOnly Property QueueCount As Integer
        Get
            Return m_Queue.Count
        End Get
    End Property

    Public Sub ReleaseTimestamp(t As Long)
        Dim found As Boolean = False
        ' Only the first frame whose timestamp matches is released; if none matches, only a
        ' warning is logged.
        For Each f As VCFrame In m_Frames
            If (f.Timestamp = t) Then
                f.Release()
                found = True
                Exit For
            End If
        Next

        If (Not found) Then
            VCLogging.WriteWarning("VCFramePool.ReleaseTimestamp: " & t & " not found.")
        End If

    End Sub

    Protected Overrides Sub DisposeInternal()
        If (m_Frames IsNot Nothing) Then
            ' Every owned frame is released, including frames still in the free queue, and then
            ' the list is emptied.
            For Each f As VCFrame In m_Frames
                f.Release()
            Next
            m_Frames.Clear()
        End If

        MyBase.DisposeInternal()
    End Sub
End Class
