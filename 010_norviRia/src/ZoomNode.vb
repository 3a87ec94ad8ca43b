Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

''' <summary>
''' The pipe between the host and the meeting node. The host side creates the pipe under a fresh
''' name and waits for the node to connect; the node side connects to that name. Each message is
''' one pipe message.
''' </summary>
Public Class ZoomNode
    Implements IDisposable

    ''' <summary>
    ''' Messages the pipe buffers in each direction, at MESSAGE_LENGTH bytes each.
    ''' </summary>
    Private Const BUFFER_COUNT As Integer = 256
    Private Const MESSAGE_LENGTH As Integer = 1024

    Public Event MessageReceived(sender As Object, e As ZoomNodeMessageEventArgs)
    Public Event Ended(sender As Object, e As EventArgs)

    Private m_PipeName As String
    Private m_Pipe As PipeStream
    Private m_SendLock As New Object
    Private m_Reader As Thread
    Private m_Disposed As Boolean

    ''' <summary>
    ''' Host side: the node is started after this, so the connection is awaited in the background.
    ''' </summary>
    Public Sub New()
        m_PipeName = "ZoomNode_" & Guid.NewGuid().ToString("N")
        Dim server As New NamedPipeServerStream(m_PipeName, PipeDirection.InOut, 1, PipeTransmissionMode.Message, PipeOptions.Asynchronous, BUFFER_COUNT * MESSAGE_LENGTH, BUFFER_COUNT * MESSAGE_LENGTH)
        m_Pipe = server
        server.BeginWaitForConnection(AddressOf _Connected, server)
    End Sub

    ''' <summary>
    ''' Node side: connects to the pipe the host created.
    ''' </summary>
    Public Sub New(pipeName As String)
        m_PipeName = pipeName
        Dim client As New NamedPipeClientStream(".", pipeName, PipeDirection.InOut, PipeOptions.Asynchronous)
        client.Connect(10000)
        client.ReadMode = PipeTransmissionMode.Message
        m_Pipe = client
        _StartReader()
    End Sub

    Public ReadOnly Property PipeName As String
        Get
            Return m_PipeName
        End Get
    End Property

    Public ReadOnly Property BufferCount As Integer
        Get
            Return BUFFER_COUNT
        End Get
    End Property

    Private Sub _Connected(ar As IAsyncResult)
        Try
            DirectCast(ar.AsyncState, NamedPipeServerStream).EndWaitForConnection(ar)
            _StartReader()
        Catch ex As Exception
            If Not m_Disposed Then
                NodeLogging.WriteError(ex, "ZoomNode.Connect")
                RaiseEvent Ended(Me, EventArgs.Empty)
            End If
        End Try
    End Sub

    Private Sub _StartReader()
        m_Reader = New Thread(AddressOf _Read)
        m_Reader.IsBackground = True
        m_Reader.Start()
    End Sub

    ''' <summary>
    ''' Reads whole messages until the pipe breaks, then raises Ended.
    ''' </summary>
    Private Sub _Read()
        Dim buffer(MESSAGE_LENGTH - 1) As Byte
        Try
            While m_Pipe.IsConnected
                Using ms As New MemoryStream
                    Do
                        Dim n As Integer = m_Pipe.Read(buffer, 0, buffer.Length)
                        If n = 0 Then Exit While
                        ms.Write(buffer, 0, n)
                    Loop Until m_Pipe.IsMessageComplete
                    ms.Position = 0
                    Dim msg = ZoomNodeMessage.Read(New BinaryReader(ms))
                    RaiseEvent MessageReceived(Me, New ZoomNodeMessageEventArgs(msg))
                End Using
            End While
        Catch ex As Exception
            If Not m_Disposed Then NodeLogging.WriteError(ex, "ZoomNode.Read")
        End Try
        If Not m_Disposed Then RaiseEvent Ended(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Safe to call from any thread; a message sent before the pipe connects is dropped.
    ''' </summary>
    Public Sub SendMessage(msg As ZoomNodeMessage)
        Using ms As New MemoryStream
            msg.Write(New BinaryWriter(ms))
            SyncLock m_SendLock
                If m_Pipe IsNot Nothing AndAlso m_Pipe.IsConnected Then
                    m_Pipe.Write(ms.GetBuffer(), 0, CInt(ms.Length))
                    m_Pipe.Flush()
                End If
            End SyncLock
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_Disposed Then
            m_Disposed = True
            SyncLock m_SendLock
                m_Pipe.Dispose()
            End SyncLock
        End If
    End Sub
End Class
