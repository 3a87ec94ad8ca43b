' Runs one WebRTC call by joining a WebRTCInstance to a signalling channel through WebRTCHost. The
' constructor creates the host and starts a background thread. That thread sends queued outgoing
' text, polls the host for incoming messages and routes offers, answers, candidates, end-call and
' chat to the instance or to events. Events from the instance go the other way: offers, answers
' and candidates created locally are sent through the host, and link changes update IsConnected
' and raise Connected or Disconnected. Link-up and PLI requests set a key-frame flag that
' WebRTCSource consumes once per request through ForceKeyFrame.
Imports System.Net.NetworkInformation
Imports PhoenixLibrary.D3D9Interop
Imports System.Threading
''' <summary>
''' The class representing a WebRTC session
''' </summary>
''' <remarks></remarks>
Public Class WebRTCSession
    Inherits WebRTCBase

    Public Event FrameArrived(ByVal sender As Object, ByVal e As WebRTCFrameArrivedEventArgs)
    Public Event SamplesArrived(ByVal sender As Object, ByVal e As WebRTCSamplesArrivedEventArgs)
    Public Event TextArrived(ByVal sender As Object, ByVal e As WebRTCTextArrivedEventArgs)
    Public Event Connected(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event Disconnected(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event LogArrived(ByVal sender As Object, ByVal e As WebRTCTextArrivedEventArgs)
    Public Event CodecChanged(ByVal sender As Object, ByVal e As System.EventArgs)


    Private m_Host As WebRTCHost

    Private WithEvents m_Instance As WebRTCInstance
    Private m_Thread As System.Threading.Thread
    ''' <summary>
    ''' DisposeInternal sets this flag, and MessageThread checks it between messages and between
    ''' waits.
    ''' </summary>
    Private m_ThreadExit As Boolean

    Private m_StartDate As Date
    ''' <summary>
    ''' This stopwatch is started in the constructor; WriteAudio stores its elapsed milliseconds
    ''' next to the last audio timestamp.
    ''' </summary>
    Private m_SRTimer As System.Diagnostics.Stopwatch

    Private m_LastAudioTimestamp As Long
    Private m_LastAudioMilliseconds As Long

    ''' <summary>
    ''' LinkUp and PLI packets set this flag, and only ForceKeyFrame clears it.
    ''' </summary>
    Private m_ForceKeyFrame As Boolean = False
    Private m_Connected As Boolean = False

    Private Class WebRTCMessage
        Public Type As String
        Public Message As String
    End Class
    ''' <summary>
    ''' Outgoing text waits here. WriteText adds to the queue on the caller's thread and
    ''' MessageThread drains it; both take the lock on the queue itself.
    ''' </summary>
    Private m_MessageQueue As New Queue(Of WebRTCMessage)

    ''' <summary>
    ''' The thread is stopped and joined before the instance is disposed, so the message loop does
    ''' not call into a disposed instance. The join may block for a pending GetNextMessages call
    ''' plus up to one second of waiting.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Thread IsNot Nothing Then
            m_ThreadExit = True
            m_Thread.Join()
        End If
        If m_Instance IsNot Nothing Then
            m_Instance.Dispose()
            m_Instance = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Protected Sub OnLogArrived(ByVal type As String, ByVal text As String)
        Dim arg As New WebRTCTextArrivedEventArgs
        arg.Type = type
        arg.Text = text
        RaiseEvent LogArrived(Me, arg)
    End Sub

    Public Shared Function CreateServerKey(ByVal auth As String) As String
        Return WebRTCHost.CreateSession(auth)
    End Function

    Public Shared Function ValidateServerKey(ByVal auth As String, ByVal key As String) As Boolean
        Return WebRTCHost.ValidateSession(auth, key)
    End Function

    ''' <summary>
    ''' This throws unless the process is 64-bit. In client mode (ServerMode False) a "caller"
    ''' message carrying callerName is sent at once, before the message thread starts.
    ''' </summary>
    Public Sub New(ByVal key As String, ByVal auth As String, ByVal instance As WebRTCInstance, ByVal callerName As String)
        If IntPtr.Size <> 8 Then
            Throw New WebRTCException("This feature is supported under 64bit only")
        End If
        m_StartDate = Now
        m_SRTimer = Stopwatch.StartNew()
        m_Host = New WebRTCHost(key, auth, instance.ServerMode)
        If instance.ServerMode = False Then
            ' The value is sent as a quoted JSON string; for example, the name Bob becomes "Bob"
            ' with the quotes included.
            m_Host.SendMessage("caller", """" & JSONHelper.EscapeString(callerName) & """")
        End If
        m_Instance = instance
        ' The instance is assigned before the thread starts because the thread calls into it. As a
        ' background thread, it does not keep the process alive.
        m_Thread = New System.Threading.Thread(AddressOf MessageThread)
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return m_Connected
        End Get
    End Property

    Public ReadOnly Property Key As String
        Get
            Return m_Host.Key
        End Get
    End Property

    Protected Sub OnTextArrived(ByVal e As WebRTCTextArrivedEventArgs)
        RaiseEvent TextArrived(Me, e)
    End Sub
    ''' <summary>
    ''' Nothing is sent here. The message only waits in the queue until the message thread sends it
    ''' as a JSON string, so this method does no network I/O.
    ''' </summary>
    Public Sub WriteText(ByVal type As String, ByVal message As String)
        Dim msg As New WebRTCMessage
        msg.Type = type
        msg.Message = message
        SyncLock m_MessageQueue
            m_MessageQueue.Enqueue(msg)
        End SyncLock
    End Sub
    ''' <summary>
    ''' The outer loop runs until exit is requested. The inner loop first drains the outgoing queue,
    ''' then fetches incoming messages, and repeats until GetNextMessages returns Nothing. Next
    ''' comes a wait of up to five 200 ms sleeps, which ends early when text is queued or exit is
    ''' requested. Any exception is logged through LogArrived and polling starts again.
    ''' </summary>
    Private Sub MessageThread()
        Do While m_ThreadExit = False
            Try
                Do While True
                    ' Reading Count without the lock is only a quick hint; the real check and the
                    ' dequeue happen under the lock.
                    If m_MessageQueue.Count > 0 Then
                        Do While True
                            Dim msg As WebRTCMessage = Nothing
                            SyncLock m_MessageQueue
                                If m_MessageQueue.Count > 0 Then
                                    msg = m_MessageQueue.Dequeue
                                End If
                            End SyncLock
                            If msg Is Nothing Then Exit Do
                            ' A message already taken from the queue when exit is requested is not
                            ' sent.
                            If m_ThreadExit Then Return
                            m_Host.SendMessage(msg.Type, """" & JSONHelper.EscapeString(msg.Message) & """")
                        Loop
                    End If
                    Dim msgList As String = m_Host.GetNextMessages()
                    If msgList Is Nothing Then Exit Do
                    ' The JSON is converted to XML so that messages can be found by the path
                    ' root/messages/item; the type child of each item picks the handling.
                    Dim obj As System.Xml.XmlDocument = JSONHelper.ConvertToXML(msgList)
                    For Each n As System.Xml.XmlNode In obj.SelectNodes("root/messages/item")
                        If m_ThreadExit Then Return
                        Dim nType As System.Xml.XmlNode = n.SelectSingleNode("type")
                        If nType IsNot Nothing Then
                            Select Case nType.InnerText
                                Case "chat", "caller"
                                    Dim nMsg As System.Xml.XmlNode = n.SelectSingleNode("message")
                                    If nMsg IsNot Nothing Then
                                        Dim t As New WebRTCTextArrivedEventArgs
                                        t.Type = nType.InnerText
                                        t.Text = nMsg.InnerText
                                        OnTextArrived(t)

                                        ' A "caller" message raises TextArrived twice: once with
                                        ' type caller and the name, then as a chat line such as
                                        ' "Bob|logged in".
                                        If nType.InnerText = "caller" Then
                                            t = New WebRTCTextArrivedEventArgs
                                            t.Type = "chat"
                                            t.Text = nMsg.InnerText & "|logged in"
                                            OnTextArrived(t)
                                        End If

                                    End If
                                Case "message"
                                    ' The item's inner XML is turned back into JSON and handed to
                                    ' the instance together with the host key.
                                    Dim offerAnswer As String = JSONHelper.ConvertToJSON(n.InnerXml)
                                    OnLogArrived("OfferAnswerReceived", offerAnswer)
                                    m_Instance.ReceiveOfferAnswer(offerAnswer, m_Host.Key)
                                Case "candidate"
                                    Dim candidate As String = JSONHelper.ConvertToJSON(n.InnerXml)
                                    OnLogArrived("CandidateReceived", candidate)
                                    m_Instance.ReceiveCandidate(candidate, m_Host.Key)
                                Case "endcall"
                                    m_Instance.ReceiveEndCall()
                                ' Any other type that has a message child is passed to LogArrived,
                                ' using the type as the log type.
                                Case Else
                                    Dim nMsg As System.Xml.XmlNode = n.SelectSingleNode("message")
                                    If nMsg IsNot Nothing Then
                                        OnLogArrived(nType.InnerText, nMsg.InnerText)
                                    End If

                            End Select
                        End If
                    Next
                Loop
            Catch ex As Exception
                OnLogArrived("MessageThread", ex.ToString)
            End Try
            ' Waits up to one second in total, leaving early on exit or as soon as outgoing text
            ' is queued.
            For n As Integer = 1 To 5
                If m_ThreadExit Then Exit Do
                If m_MessageQueue.Count > 0 Then Exit For
                System.Threading.Thread.Sleep(200)
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Candidate JSON from the instance is sent as-is, not quoted the way WriteText quotes its
    ''' text. Errors are logged instead of thrown, because this runs inside an event handler.
    ''' </summary>
    Private Sub m_Instance_CandidateCreated(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.CandidateCreated
        Try
            Dim cand As String = e.JSON
            m_Host.SendMessage("candidate", cand)
            OnLogArrived("CandidateCreated", cand)
        Catch ex As Exception
            OnLogArrived("CandidateCreatedError", ex.Message)
        End Try
    End Sub

    Private Sub m_Instance_FrameArrived(sender As Object, e As WebRTCFrameArrivedEventArgs) Handles m_Instance.FrameArrived
        RaiseEvent FrameArrived(Me, e)
    End Sub

    Private Sub m_Instance_LinkDown(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.LinkDown
        m_Connected = False
        RaiseEvent Disconnected(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Connected is raised after m_Connected is set, so its handlers see IsConnected as True.
    ''' The key frame flag makes the first frame after connecting request a key frame.
    ''' </summary>
    Private Sub m_Instance_LinkUp(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.LinkUp
        m_Connected = True
        m_ForceKeyFrame = True
        RaiseEvent Connected(Me, EventArgs.Empty)

    End Sub
    ''' <summary>
    ''' This reads and clears the flag, so each LinkUp or PLI request returns True exactly once.
    ''' WebRTCSource calls it for every encoded frame.
    ''' </summary>
    Friend Function ForceKeyFrame() As Boolean
        If m_ForceKeyFrame = True Then
            m_ForceKeyFrame = False
            Return True
        End If
        Return False
    End Function

    Private Sub m_Instance_OfferAnswerCreated(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.OfferAnswerCreated
        Try
            Dim offerAnswer As String = e.JSON
            m_Host.SendMessage("message", offerAnswer)
            OnLogArrived("OfferAnswerCreated", offerAnswer)
        Catch ex As Exception
            OnLogArrived("OfferAnswerCreatedError", ex.Message)
        End Try
    End Sub
    
    Friend Sub WriteVideo(ByVal encodedData As WebRTCData, ByVal sz As System.Drawing.Size)
        If m_Instance IsNot Nothing Then
            m_Instance.SendFrame(encodedData, sz)
        End If
    End Sub
    ''' <summary>
    ''' The audio timestamp and the stopwatch time are recorded before the data is handed to the
    ''' instance.
    ''' </summary>
    Public Sub WriteAudio(ByVal data As WebRTCData)
        If m_Instance IsNot Nothing Then
            m_LastAudioTimestamp = data.Timestamp
            m_LastAudioMilliseconds = m_SRTimer.ElapsedMilliseconds
            m_Instance.SendFrame(data)
        End If
    End Sub

    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")> _
    Private Shared Sub CopyMemory(ByVal Destination As IntPtr, ByVal Source As IntPtr, ByVal Length As UInt32)
    End Sub

    ' Copy data from one buffer to another
    Public Sub PlanarCopy(ByVal src As Byte(), ByVal srcStride As Integer, ByVal dst As IntPtr, ByVal dstStride As Integer, ByVal w As Integer, ByVal h As Integer)
        ' Copies h rows of w bytes, moving the source and the destination by their own strides so
        ' that row padding is skipped. For example, with w=640, srcStride=1280 and dstStride=768,
        ' row 1 is read at offset 1280 and written at offset 768.
        Dim srcIndex As Integer = 0
        Dim dstIndex As Integer = 0
        For y As Integer = 0 To h - 1
            Dim ptr As IntPtr = New IntPtr(dst.ToInt64 + dstIndex)
            System.Runtime.InteropServices.Marshal.Copy(src, srcIndex, ptr, w)
            srcIndex += srcStride
            dstIndex += dstStride
        Next y
    End Sub
    ''' <summary>
    ''' This overload does the same row copy from native memory, using RtlMoveMemory for each row.
    ''' </summary>
    Public Sub PlanarCopy(ByVal src As IntPtr, ByVal srcStride As Integer, ByVal dst As IntPtr, ByVal dstStride As Integer, ByVal w As Integer, ByVal h As Integer)
        Dim srcIndex As Integer = 0
        Dim dstIndex As Integer = 0
        For y As Integer = 0 To h - 1
            Dim ptr1 As IntPtr = New IntPtr(src.ToInt64 + srcIndex)
            Dim ptr2 As IntPtr = New IntPtr(dst.ToInt64 + dstIndex)
            CopyMemory(ptr2, ptr1, CUInt(w))
            srcIndex += srcStride
            dstIndex += dstStride
        Next y
    End Sub

    ''' <summary>
    ''' A PLI from the receiver sets the flag, so the next encoded frame sent to this session
    ''' triggers a codec key-frame request.
    ''' </summary>
    Private Sub m_Instance_ProcessRTCP(sender As Object, e As WebRTCProcessRTCPEventArgs) Handles m_Instance.ProcessRTCP
        If e.RTCP IsNot Nothing Then
            For Each rtcp As WebRTCRTCP In e.RTCP
                Select Case rtcp.Type
                    Case WebRTCRTCPType.PLI
                        m_ForceKeyFrame = True
                End Select
            Next
        End If
    End Sub

    Private Sub m_Instance_SamplesArrived(sender As Object, e As WebRTCSamplesArrivedEventArgs) Handles m_Instance.SamplesArrived
        RaiseEvent SamplesArrived(Me, e)
    End Sub

    ''' <summary>
    ''' Exceptions raised inside the instance are logged instead of rethrown.
    ''' </summary>
    Private Sub m_Instance_UnhandledException(sender As Object, e As WebRTCInstanceExceptionArgs) Handles m_Instance.UnhandledException
        If e.Exception IsNot Nothing Then
            OnLogArrived("UnhandledException", e.Exception.ToString())
        End If
    End Sub

    Public ReadOnly Property Instance As WebRTCInstance
        Get
            Return m_Instance
        End Get
    End Property

    Private Sub m_Instance_CodecChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Instance.CodecChanged
        RaiseEvent CodecChanged(Me, e)
    End Sub
End Class
