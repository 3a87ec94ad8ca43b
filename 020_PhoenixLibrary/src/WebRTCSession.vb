' Couples one signaling channel (WebRTCHost) with one WebRTCInstance peer. The constructor opens
' the host and starts a background thread. That thread alternates between sending queued outgoing
' text and polling the host for incoming messages, which it parses and dispatches: chat text
' becomes events, while offers, answers, candidates and end-call go to the instance. Instance
' events flow the other way: locally created offers and candidates go to the host, link changes
' update the connection flag, and link-up or PLI feedback raises a key-frame request that
' WebRTCSource reads through GetForceKeyFrame. Disposal stops the thread before it disposes the
' instance.
Imports PhoenixLibrary.JSONHelper
Imports System.Threading
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Class WebRTCSession
	Inherits WebRTCBase

    Public Event FrameArrived(sender As Object, e As WebRTCFrameArrivedEventArgs)
    Public Event SamplesArrived(sender As Object, e As WebRTCSamplesArrivedEventArgs)
    Public Event TextArrived(sender As Object, e As WebRTCTextArrivedEventArgs)
    Public Event Connected(sender As Object, e As EventArgs)
    Public Event Disconnected(sender As Object, e As EventArgs)
    Public Event LogArrived(sender As Object, e As WebRTCTextArrivedEventArgs)
    Public Event CodecChanged(sender As Object, e As EventArgs)

    Protected Sub OnLogArrived(type As String, text As String)
        Dim e As New WebRTCTextArrivedEventArgs()
        e.Type = type
        e.Text = text
        RaiseEvent LogArrived(Me, e)
    End Sub

    ''' <summary>
    ''' These shared helpers forward directly to WebRTCHost and need no session object.
    ''' </summary>
    Public Shared Function CreateServerKey(auth As String) As String
        Return WebRTCHost.CreateSession(auth)
    End Function

    Public Shared Function ValidateServerKey(auth As String, key As String) As Boolean
        Return WebRTCHost.ValidateSession(auth, key)
    End Function

    Public Shared Function SetSTUN(auth As String, key As String, enabled As Boolean) As Boolean
        Return WebRTCHost.SetSTUN(auth, key, enabled)
    End Function

    Private m_Host As WebRTCHost
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to whatever instance is assigned here;
    ''' setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents m_Instance As WebRTCInstance
    Private m_Thread As Thread
    ''' <summary>
    ''' Set only by DisposeInternal; MessageThread checks it between messages and during its idle
    ''' wait.
    ''' </summary>
    Private m_ThreadExit As Boolean

    Public Sub New(key As String, auth As String, instance As WebRTCInstance, callerName As String)
        ' The library requires a 64-bit process, and the constructor rejects 32-bit callers before
        ' creating anything.
        If (IntPtr.Size <> 8) Then
            Throw New WebRTCException("This feature is supported under 64bit only")
        End If

        m_StartDate = Now
        m_SRTimer = Stopwatch.StartNew()

        m_Host = New WebRTCHost(key, auth, instance.ServerMode)

        ' Only in client mode is the caller name announced, and it is sent before the thread
        ' starts, so it reaches the host ahead of any text from WriteText.
        If instance.ServerMode = False Then
            ' Values sent to the host are JSON string literals: the text is escaped, then wrapped
            ' in double quotes.
            m_Host.SendMessage("caller", """" & JSONHelper.EscapeString(callerName) & """")
        End If

        ' The instance is assigned before the thread starts because the thread dispatches incoming
        ' offers and candidates to it.
        m_Instance = instance

        m_Thread = New Thread(New ThreadStart(AddressOf MessageThread))
        m_Thread.IsBackground = True
        m_Thread.Start()
    End Sub

    ''' <summary>
    ''' Win32 RtlMoveMemory, used by the pointer overload of PlanarCopy to copy one row of Length
    ''' bytes.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="RtlMoveMemory")> _
    Private Shared Sub CopyMemory(ByVal Destination As IntPtr, ByVal Source As IntPtr, ByVal Length As UInteger)
    End Sub

    ''' <summary>
    ''' Shutdown runs in this order: signal the thread, Join it, then dispose the instance, so the
    ''' thread never dispatches into a disposed instance. During the idle wait, Join returns within
    ''' about 200 ms.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If (m_Thread IsNot Nothing) Then
            m_ThreadExit = True
            m_Thread.Join()
        End If

        If (m_Instance IsNot Nothing) Then
            m_Instance.Dispose()
            m_Instance = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    Private m_StartDate As Date
    Private m_SRTimer As Stopwatch
    ''' <summary>
    ''' Set by link-up, PLI feedback and SetForceKeyFrame, and cleared only by GetForceKeyFrame, so
    ''' several requests between two reads collapse into one.
    ''' </summary>
    Private m_ForceKeyFrame As Boolean = False
    Private m_Connected As Boolean = False
    ''' <summary>
    ''' Outgoing text queue, filled by WriteText on any thread and drained by MessageThread; every
    ''' Enqueue and Dequeue happens under SyncLock on the queue itself.
    ''' </summary>
    Private m_MessageQueue As New Queue(Of WebRTCMessage)

    Private Class WebRTCMessage
        Public Type As String
        Public Message As String
    End Class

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

    Protected Sub OnTextArrived(e As WebRTCTextArrivedEventArgs)
        RaiseEvent TextArrived(Me, e)
    End Sub

    ''' <summary>
    ''' Only enqueues; the message is sent later on the message thread, in enqueue order, as a JSON
    ''' string.
    ''' </summary>
    Public Sub WriteText(type As String, message As String)
        Dim msg As New WebRTCMessage()
        msg.Type = type
        msg.Message = message

        SyncLock m_MessageQueue
            m_MessageQueue.Enqueue(msg)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The outer loop runs until exit is requested. The inner loop first drains all queued text,
    ''' then polls the host once. When the poll returns Nothing, or any exception is thrown and
    ''' logged, control drops into the idle wait and then starts over.
    ''' </summary>
    Private Sub MessageThread()
        Do Until m_ThreadExit
            Try
                Do While True
                    Dim msg As WebRTCMessage

                    ' This cheap unlocked check only skips the drain; the count is checked again
                    ' under the lock before anything is dequeued.
                    If (m_MessageQueue.Count > 0) Then
                        Do While True
                            msg = Nothing
                            SyncLock m_MessageQueue
                                If (m_MessageQueue.Count > 0) Then
                                    msg = m_MessageQueue.Dequeue()
                                End If
                            End SyncLock

                            If (msg Is Nothing) Then
                                Exit Do
                            End If

                            ' Checked after dequeuing, so on shutdown the message just taken is
                            ' not sent.
                            If (m_ThreadExit) Then
                                Return
                            End If

                            m_Host.SendMessage(msg.Type, """" & JSONHelper.EscapeString(msg.Message) & """")
                        Loop
                    End If

                    Dim str = m_Host.GetNextMessages()

                    If (str Is Nothing) Then
                        Exit Do
                    End If

                    ' The JSON reply is read through its XML form; only item elements under
                    ' messages are handled, each one selected by its type child.
                    Dim xml = JSONHelper.ConvertToXML(str)
                    For Each item As System.Xml.XmlNode In xml.SelectNodes("root/messages/item")
                        If (m_ThreadExit) Then
                            Return
                        End If

                        Dim node As System.Xml.XmlNode = item.SelectSingleNode("type")
                        If (node IsNot Nothing) Then
                            Select Case node.InnerText
                                ' Chat and caller items raise TextArrived with their own type. A
                                ' caller item also raises a second chat event: a caller text X
                                ' becomes the chat text "X|logged in".
                                Case "chat", "caller"
                                    Dim node2 As System.Xml.XmlNode = item.SelectSingleNode("message")
                                    If (node2 IsNot Nothing) Then
                                        Dim e As New WebRTCTextArrivedEventArgs()
                                        e.Type = node.InnerText
                                        e.Text = node2.InnerText
                                        OnTextArrived(e)

                                        If (node.InnerText = "caller") Then
                                            e = New WebRTCTextArrivedEventArgs()
                                            e.Type = "chat"
                                            e.Text = node2.InnerText & "|logged in"
                                            OnTextArrived(e)
                                        End If
                                    End If
                                Case "message"
                                    ' The whole item is turned back into JSON and passed to the
                                    ' instance together with the host key.
                                    Dim val As String = JSONHelper.ConvertToJSON(item.InnerXml)
                                    OnLogArrived("OfferAnswerReceived", val)
                                    m_Instance.ReceiveOfferAnswer(val, m_Host.Key)
                                Case "candidate"
                                    Dim val As String = JSONHelper.ConvertToJSON(item.InnerXml)
                                    OnLogArrived("CandidateReceived", val)
                                    ' This is a plain substring test: a candidate whose JSON
                                    ' contains an empty candidate string is logged but never
                                    ' passed to the instance. It matches only when the spacing is
                                    ' exactly as written.
                                    If (val.Contains("{""candidate"":"""",") = False) Then
                                        m_Instance.ReceiveCandidate(val, m_Host.Key)
                                    End If
                                Case "endcall"
                                    m_Instance.ReceiveEndCall()
                                ' Unknown types are only logged, with the type as the log type,
                                ' and only if they carry a message child.
                                Case Else
                                    Dim node2 As System.Xml.XmlNode = item.SelectSingleNode("message")
                                    If (node2 IsNot Nothing) Then
                                        OnLogArrived(node.InnerText, node2.InnerText)
                                    End If
                            End Select
                        End If
                    Next
                Loop
            Catch ex As Exception
                ' Errors from the host, parsing or the instance handlers are logged and do not end
                ' the thread; the queue keeps its pending text.
                OnLogArrived("MessageThread", ex.ToString)
            End Try

            ' The idle wait polls up to 10 times at 200 ms, about 2 s in all. It ends early when
            ' text is queued, so WriteText latency stays low, and it returns at once when exit is
            ' requested.
            For r As Integer = 1 To 10
                If (m_ThreadExit) Then Exit Sub

                If (m_MessageQueue.Count > 0) Then
                    Exit For
                End If

                Thread.Sleep(200)
            Next
        Loop
    End Sub

    ''' <summary>
    ''' Forwards a locally created candidate as raw JSON under type "candidate", unquoted unlike
    ''' WriteText text; failures are logged, not rethrown into the instance.
    ''' </summary>
    Private Sub m_Instance_CandidateCreated(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.CandidateCreated
        Try
            Dim str As String = e.JSON

            m_Host.SendMessage("candidate", str)
            OnLogArrived("CandidateCreated", str)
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
    ''' A new link asks for a key frame so the peer receives a frame it can decode without earlier
    ''' ones.
    ''' </summary>
    Private Sub m_Instance_LinkUp(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.LinkUp
        m_Connected = True
        m_ForceKeyFrame = True
        RaiseEvent Connected(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Read-and-clear: returns True at most once per request. WebRTCSource calls it once for each
    ''' encoded frame.
    ''' </summary>
    Friend Function GetForceKeyFrame() As Boolean
        If (m_ForceKeyFrame) Then
            m_ForceKeyFrame = False
            Return True
        Else
            Return False
        End If
    End Function

    Friend Sub SetForceKeyFrame()
        m_ForceKeyFrame = True
    End Sub

    Private Sub m_Instance_OfferAnswerCreated(sender As Object, e As WebRTCInstanceEventArgs) Handles m_Instance.OfferAnswerCreated
        Try
            Dim str As String = e.JSON

            ' Sent under type "message", the same type the receiving side dispatches to
            ' ReceiveOfferAnswer.
            m_Host.SendMessage("message", str)
            OnLogArrived("OfferAnswerCreated", str)
        Catch ex As Exception
            OnLogArrived("OfferAnswerCreatedError", ex.Message)
        End Try
    End Sub

    Friend Sub WriteVideo(encodedData As WebRTCData, sz As Size)
        If (m_Instance IsNot Nothing) Then
            m_Instance.SendFrame(encodedData, sz)
        End If
    End Sub

    Public Sub WriteAudio(data As WebRTCData)
        If (m_Instance IsNot Nothing) Then
            m_Instance.SendFrame(data)
        End If
    End Sub

    ''' <summary>
    ''' Copies h rows of w bytes, advancing source and destination by their own strides; bytes
    ''' between w and the stride are left untouched. Example: with w=640, srcStride=640 and
    ''' dstStride=768, row 2 is read from offset 1280 and written at offset 1536.
    ''' </summary>
    Public Sub PlanarCopy(src() As Byte, srcStride As Integer, dst As IntPtr, dstStride As Integer, w As Integer, h As Integer)
        Dim s As Integer = 0
        Dim d As Integer = 0

        Dim dst1 As IntPtr

        For p = 0 To h - 1
            dst1 = New IntPtr(dst.ToInt64() + d)
            Marshal.Copy(src, s, dst1, w)

            s += srcStride
            d += dstStride
        Next
    End Sub

    ''' <summary>
    ''' Same row walk for unmanaged memory; each row address is built from the Int64 base plus the
    ''' running offset, then copied with CopyMemory.
    ''' </summary>
    Public Sub PlanarCopy(src As IntPtr, srcStride As Integer, dst As IntPtr, dstStride As Integer, w As Integer, h As Integer)
        Dim s As Integer = 0
        Dim d As Integer = 0

        Dim src1, dst1 As IntPtr

        For p = 0 To h - 1
            src1 = New IntPtr(src.ToInt64() + s)
            dst1 = New IntPtr(dst.ToInt64() + d)

            CopyMemory(dst1, src1, CUInt(w))

            s += srcStride
            d += dstStride
        Next
    End Sub

    ''' <summary>
    ''' Only PLI entries matter here; each one sets the key-frame request, and all other RTCP types
    ''' are ignored.
    ''' </summary>
    Private Sub m_Instance_ProcessRTCP(sender As Object, e As WebRTCProcessRTCPEventArgs) Handles m_Instance.ProcessRTCP
        If (e.RTCP IsNot Nothing) Then
            For Each x In e.RTCP
                If (x.Type = WebRTCRTCPType.PLI) Then
                    m_ForceKeyFrame = True
                End If
            Next
        End If
    End Sub

    Private Sub m_Instance_SamplesArrived(sender As Object, e As WebRTCSamplesArrivedEventArgs) Handles m_Instance.SamplesArrived
        RaiseEvent SamplesArrived(Me, e)
    End Sub

    ''' <summary>
    ''' Reports instance exceptions through LogArrived; events that carry no exception are dropped.
    ''' </summary>
    Private Sub m_Instance_UnhandledException(sender As Object, e As WebRTCInstanceExceptionArgs) Handles m_Instance.UnhandledException
        If (e.Exception IsNot Nothing) Then
            Me.OnLogArrived("UnhandledException", e.Exception.ToString)
        End If
    End Sub

    Public ReadOnly Property Instance As WebRTCInstance
        Get
            Return m_Instance
        End Get
    End Property

    Private Sub m_Instance_CodecChanged(sender As Object, e As EventArgs) Handles m_Instance.CodecChanged
        RaiseEvent CodecChanged(Me, e)
    End Sub
End Class
