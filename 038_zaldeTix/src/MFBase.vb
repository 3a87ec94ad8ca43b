Imports zaldeTix.MediaFoundation

''' <summary>
''' Base of the Media Foundation objects. Media Foundation is started once for all instances and
''' shut down when the last instance is disposed.
''' </summary>
Public MustInherit Class MFBase
    Inherits VCBase

    Private Const MF_VERSION As Integer = &H20070
    Private Shared m_Lock As New Object
    Private Shared m_Count As Integer = 0

    Public Shared Sub Startup()
        SyncLock m_Lock
            If m_Count = 0 Then
                Runtime.InteropServices.Marshal.ThrowExceptionForHR(MFExtern.MFStartup(MF_VERSION, 0))
            End If
            m_Count += 1
        End SyncLock
    End Sub

    Public Shared Sub Shutdown()
        SyncLock m_Lock
            m_Count -= 1
            If m_Count = 0 Then
                MFExtern.MFShutdown()
            End If
        End SyncLock
    End Sub

    Protected Sub New()
        Startup()
    End Sub

    Protected Overrides Sub DisposeInternal()
        Shutdown()
        MyBase.DisposeInternal()
    End Sub
End Class
