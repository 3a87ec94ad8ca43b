''' <summary>
''' The designer's recent files, one path a line in a file under the user's application data.
''' </summary>
Public Class GraphicsSettings

    Private Const MaxRecent As Integer = 10
    Private m_Recent As New List(Of String)

    Public Sub New()
        If IO.File.Exists(FileName) Then
            m_Recent.AddRange(IO.File.ReadAllLines(FileName))
        End If
    End Sub

    Public Shared ReadOnly Property FileName() As String
        Get
            Return IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "GraphicsUI", "recent.txt")
        End Get
    End Property

    ''' <summary>
    ''' Moves the file to the top of the list; the oldest entries beyond ten drop off.
    ''' </summary>
    Public Sub AddRecent(ByVal filename As String)
        m_Recent.Remove(filename)
        m_Recent.Insert(0, filename)
        If m_Recent.Count > MaxRecent Then m_Recent.RemoveRange(MaxRecent, m_Recent.Count - MaxRecent)
    End Sub

    Public Function GetRecent() As String()
        Return m_Recent.ToArray()
    End Function

    Public Sub Save()
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileName))
        IO.File.WriteAllLines(FileName, m_Recent.ToArray())
    End Sub

End Class
