' Base for sources polled by the DataSourceBase timer. OnFileChanged runs when the configured
' file's path or last write time differs from the pair last seen, and a non-file URL goes to
' OnURLChanged on every tick.
Imports System
Imports System.IO

Public MustInherit Class FileChangeDataSource
   Inherits DataSourceBase
 
   Private m_LastModified As DateTime 
   Private m_LastModifiedPath As String 

   Protected MustOverride Sub OnFileChanged(ByVal szPath As String )
     Public Sub New( ByVal timerTickMilliseconds As Integer )
        MyBase.New( timerTickMilliseconds )
    End Sub

    Protected Overrides Sub OnTick()
        Dim u As Uri = Me.URL 
        If ( u IsNot Nothing ) Then
            If (u.IsFile) Then 
                Dim szPath As String = u.LocalPath
                If ( File.Exists( szPath )) Then
                    Dim fi As New FileInfo(szPath) 
                    ' The tick is skipped only when both the path and the UTC write time match.
                    If ((m_LastModifiedPath = szPath) AndAlso (m_LastModified = fi.LastWriteTimeUtc)) Then
                        Return 
                    End If 
                    
                    OnFileChanged(szPath) 
                    ' Recorded after the handler, so if OnFileChanged throws, the next tick tries
                    ' again.
                    m_LastModifiedPath = szPath 
                    m_LastModified = fi.LastWriteTimeUtc 
                End If
            Else
                OnURLChanged(u)
            End If 
        End If 
   End Sub

    Protected Overridable Sub SetFileChanged()
        ' Clearing the timestamp makes the next tick report the file as changed.
        m_LastModified = Nothing
    End Sub 

    Protected overridable Sub OnURLChanged( byVal u as Uri ) 
    End Sub
    
    Public Overrides Sub SetProperty(ByVal szName As String, ByVal value As String)
        MyBase.SetProperty(szName, value)
        ' The next tick then reloads the file under the new setting.
        SetFileChanged()
    End Sub
End Class
