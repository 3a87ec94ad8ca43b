' Writes lines to a log file in VCLogging.LogPath named from the given name and the creation day,
' flushing each line; a failed write is ignored and disposal closes the file.
Imports System.IO

Public Class VCLog
    Inherits VCBase
    Private m_Stream As StreamWriter
    Public Sub New(ByVal logName As String)
        Dim szLogPath As String = VCLogging.LogPath + "\" + logName + "-" + Now.ToString("yyyyMMdd") + ".log"
        ' This StreamWriter constructor overwrites an existing file, so a second log with the same
        ' name on the same day replaces the first.
        m_Stream = New StreamWriter(szLogPath)
        m_Stream.AutoFlush = True
    End Sub
    Public Sub WriteLine(ByVal szMessage As String)
        Try
            m_Stream.WriteLine(szMessage)
        Catch ex As Exception

        End Try
    End Sub
    Protected Overrides Sub DisposeInternal()
        If m_Stream IsNot Nothing Then
            m_Stream.Dispose()
            m_Stream = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
