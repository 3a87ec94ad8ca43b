' Wraps receiving from an NDI source behind one interface. The work is done either by an
' in-process NDIReceiveEx or by an NDINodeServer that runs ndinode.exe from the application
' directory. The constructor fixes the mode once, and every member then branches on
' m_SeparateProcess. In separate-process mode, only Receive, SendTally and SendMetaData reach the
' backend; the other members return fixed defaults or do nothing. If the helper process fails
' inside Receive, the error is kept in LastException and a fresh helper is started.
Imports System.Runtime.InteropServices

Public Class NDIReceiveProxy
    Inherits NDIBase

    ' Class that handles the receive of an NDI source.

    Private m_SeparateProcess As Boolean
    ''' <summary>
    ''' Only one of m_Server and m_Receive is created, depending on the mode chosen in the
    ''' constructor.
    ''' </summary>
    Private m_Server As NDINodeServer
    Private m_Receive As NDIReceiveEx
    Private m_Source As NDISource
    Private m_PreferUYVY As Boolean

    Private m_LastException As Exception
    Public ReadOnly Property LastException As Exception
        Get
            Return m_LastException
        End Get
    End Property

    Public Sub New(s As NDISource, preferUYVY As Boolean, separateProcess As Boolean)
        m_Instance = New IntPtr(1) ' Dummy value, actual instance is inside the class. This is just to catch the check in dispose.
        m_SeparateProcess = separateProcess
        m_Source = s
        m_PreferUYVY = preferUYVY
        ' m_Source and m_PreferUYVY are assigned first because CreateProcess reads them. They are
        ' also kept so that a helper restarted later uses the same source and format setting.
        If (separateProcess) Then
            CreateProcess()
        Else
            m_Receive = New NDIReceiveEx(s, preferUYVY)
        End If
    End Sub

    Private Sub CreateProcess()
        ' The executable path is built by plain concatenation with a backslash, so it expects
        ' ndinode.exe to sit beside the application's own executable.
        m_Server = New NDINodeServer(My.Application.Info.DirectoryPath + "\ndinode.exe", m_Source, m_PreferUYVY)
    End Sub

    Public ReadOnly Property Source As NDISource
        Get
            Return m_Source
        End Get
    End Property

    ''' <summary>
    ''' Only NDIException is caught here; any other exception from either backend reaches the
    ''' caller, and LastException keeps its old value.
    ''' </summary>
    Public Function Receive(timeout_ms As Integer) As NDIFrame
        Dim frame As NDIFrame = Nothing
        If (m_SeparateProcess) Then
            Try
                frame = m_Server.Receive(timeout_ms)
            Catch ex As NDIException
                m_LastException = ex
                m_Server.Dispose()
                CreateProcess()
                Return Nothing
            End Try
        Else
            frame = m_Receive.Receive(timeout_ms)
        End If
        ' Any Receive that returns through here clears the previous error, even when the frame is
        ' Nothing. LastException therefore describes only the most recent failed call.
        m_LastException = Nothing
        Return frame
    End Function

    Public Sub Send(f As NDIFrame)
        If (m_SeparateProcess) Then

        Else
            m_Receive.Send(f)
        End If
    End Sub

    Public Sub SendTally(program As Boolean, preview As Boolean)
        If (m_SeparateProcess) Then
            m_Server.SendTally(program, preview)
        Else
            m_Receive.SendTally(program, preview)
        End If
    End Sub

    Public Sub SendMetaData(xml As String)
        If (m_SeparateProcess) Then
            m_Server.SendMetaData(xml)
        Else
            m_Receive.SendMetaData(xml)
        End If
    End Sub

    Public Sub UpdateConfiguration()
        If m_SeparateProcess Then
        Else
            m_Receive.UpdateConfiguration()
        End If
    End Sub

    Public ReadOnly Property WebURL As String
        Get
            If m_SeparateProcess Then
                Return ""
            Else
                Return m_Receive.WebURL
            End If
        End Get
    End Property

    Public ReadOnly Property PTZEnabled As Boolean
        Get
            If m_SeparateProcess Then
                Return False
            Else
                Return m_Receive.PTZEnabled
            End If
        End Get
    End Property

    Public ReadOnly Property RecordingEnabled As Boolean
        Get
            If m_SeparateProcess Then
                Return False
            Else
                Return m_Receive.RecordingEnabled
            End If
        End Get
    End Property

    Public Function IsRecording() As Boolean
        If m_SeparateProcess Then
            Return False
        Else
            Return m_Receive.IsRecording()
        End If
    End Function

    Public Function GetRecordingTime() As TimeSpan
        If m_SeparateProcess Then
            Return TimeSpan.Zero
        Else
            Return m_Receive.GetRecordingTime()
        End If
    End Function

    Public Function GetRecordingFilename() As String
        If m_SeparateProcess Then
            Return Nothing
        Else
            Return m_Receive.GetRecordingFilename()
        End If
    End Function

    Public Sub StartStopRecording(start As Boolean, filename As String)
        If m_SeparateProcess Then
        Else
            m_Receive.StartStopRecording(start, filename)
        End If
    End Sub

    ''' <summary>
    ''' Both backends are checked for Nothing because only one of them exists. Each is set to
    ''' Nothing after disposal, so a repeated call does not dispose it twice.
    ''' </summary>
    Protected Overrides Sub DisposeInternal(h As IntPtr)
        If Not m_Server Is Nothing Then
            m_Server.Dispose()
            m_Server = Nothing
        End If
        If Not m_Receive Is Nothing Then
            m_Receive.Dispose()
            m_Receive = Nothing
        End If
        m_Instance = Nothing
        MyBase.DisposeInternal(h)
    End Sub
End Class
