' Holds one message between the host and the meeting node as plain public fields, and turns it
' into bytes and back. Write lays the fields out in a fixed order and Read takes them back in that
' same order, so the two must always change together. ZoomNode's SendMessage calls Write into a
' memory stream and sends it as one pipe message. Its reader thread rebuilds the message with Read
' and hands it out in ZoomNodeMessageEventArgs. Fields a constructor leaves unset keep zero or
' Nothing and are still sent.
Imports System.IO

''' <summary>
''' One message between the host and the meeting node. Which fields carry what depends on Type; the
''' constructors below set them as the two sides read them.
''' </summary>
Public Class ZoomNodeMessage
    ''' <summary>
    ''' Every field is serialized on each message, whether or not the message's Type uses it.
    ''' </summary>
    Public Type As ZoomNodeMessageType
    Public UserId As UInteger
    Public Param1 As Integer
    Public Param2 As Integer
    Public Param3 As Integer
    Public Param4 As Integer
    Public Param5 As Integer
    ''' <summary>
    ''' The only 64-bit field; Write and Read handle it as eight bytes after the five 32-bit params.
    ''' </summary>
    Public Param9 As Long
    Public Message As String
    Public Extra As String
    Public Extra2 As String

    Public Sub New(t As ZoomNodeMessageType)
        Type = t
    End Sub
    ''' <summary>
    ''' This overload and the next two are chosen by the argument's declared type: an Integer fills
    ''' Param1, a UInteger fills UserId and a Long fills Param9. A caller must pass the matching
    ''' type to reach the intended field.
    ''' </summary>
    Public Sub New(t As ZoomNodeMessageType, p1 As Integer)
        Type = t
        Param1 = p1
    End Sub
    Public Sub New(t As ZoomNodeMessageType, uId As UInteger)
        Type = t
        UserId = uId
    End Sub
    Public Sub New(t As ZoomNodeMessageType, p9 As Long)
        Type = t
        Param9 = p9
    End Sub
    Public Sub New(t As ZoomNodeMessageType, uId As UInteger, p1 As Integer, p2 As Integer)
        Type = t
        UserId = uId
        Param1 = p1
        Param2 = p2
    End Sub
    Public Sub New(t As ZoomNodeMessageType, p1 As Integer, p2 As Integer, p3 As Integer)
        Type = t
        Param1 = p1
        Param2 = p2
        Param3 = p3
    End Sub
    Public Sub New(t As ZoomNodeMessageType, p1 As Integer, p2 As Integer, msg As String)
        Type = t
        Param1 = p1
        Param2 = p2
        Message = msg
    End Sub
    ''' <summary>
    ''' Takes the same types as the overload above but in another order; argument order alone
    ''' decides which of the two is called.
    ''' </summary>
    Public Sub New(t As ZoomNodeMessageType, msg As String, p1 As Integer, p2 As Integer)
        Type = t
        Message = msg
        Param1 = p1
        Param2 = p2
    End Sub
    Public Sub New(t As ZoomNodeMessageType, msg As String, uId As UInteger, p1 As Integer)
        Type = t
        Message = msg
        UserId = uId
        Param1 = p1
    End Sub
    ''' <summary>
    ''' The chat message type is stored in Param1 through the widening conversion from an enum to
    ''' its Integer underlying type.
    ''' </summary>
    Public Sub New(t As ZoomNodeMessageType, uId As UInteger, msg As String, typ As ZoomChatMessageType)
        Type = t
        UserId = uId
        Message = msg
        Param1 = typ
    End Sub
    Public Sub New(t As ZoomNodeMessageType, msg As String, ex As String, ex2 As String)
        Type = t
        Message = msg
        Extra = ex
        Extra2 = ex2
    End Sub
    ''' <summary>
    ''' A user join: the host reads Extra2 as the unique id, Message as the name, Extra as the avatar.
    ''' </summary>
    Public Sub New(t As ZoomNodeMessageType, uId As UInteger, uniqueId As String, name As String, avatar As String)
        Type = t
        UserId = uId
        Extra2 = uniqueId
        Message = name
        Extra = avatar
    End Sub
    ''' <summary>
    ''' A video frame for the meeting, in buffer idx of the read-video pool.
    ''' </summary>
    Public Sub New(idx As Integer, w As Integer, h As Integer, fmt As Integer)
        ' Each of these index-first overloads fixes Type itself, so callers pass no message type.
        Type = ZoomNodeMessageType.SendVideo
        Param1 = idx
        Param2 = w
        Param3 = h
        Param4 = fmt
    End Sub
    ''' <summary>
    ''' Audio for the meeting, in buffer idx of the read-audio pool.
    ''' </summary>
    Public Sub New(idx As Integer, sampleRate As Integer, channels As Integer)
        Type = ZoomNodeMessageType.SendAudio
        Param1 = idx
        Param2 = sampleRate
        Param3 = channels
    End Sub
    ''' <summary>
    ''' Audio from the meeting, in buffer idx of the write-audio pool.
    ''' </summary>
    Public Sub New(idx As Integer, uId As UInteger, sampleRate As Integer, channels As Integer)
        Type = ZoomNodeMessageType.AudioReceived
        Param1 = idx
        UserId = uId
        Param2 = sampleRate
        Param3 = channels
    End Sub
    ''' <summary>
    ''' Video from the meeting, in buffer idx of the write-video pool.
    ''' </summary>
    Public Sub New(idx As Integer, uId As UInteger, typ As ZoomDataType, w As Integer, h As Integer, rotation As Integer)
        Type = ZoomNodeMessageType.VideoReceived
        Param1 = idx
        UserId = uId
        Param2 = typ
        Param3 = w
        Param4 = h
        Param5 = rotation
    End Sub
    Public Sub New(password As String, url As String)
        Type = ZoomNodeMessageType.MeetingInfo
        Message = password
        Extra = url
    End Sub
    Public Sub New(typ As ZoomNoticeType, msg As String)
        Type = ZoomNodeMessageType.NoticeReceived
        Param1 = typ
        Message = msg
    End Sub
    ''' <summary>
    ''' Sends an exception across the pipe as text: Message and Extra hold its message and stack
    ''' trace, and Param1 holds its ZoomSource. The exception object itself is not sent.
    ''' </summary>
    Public Sub New(ex As ZoomException)
        Type = ZoomNodeMessageType.Exception
        Message = ex.Message
        Extra = ex.StackTrace
        Param1 = ex.ZoomSource
    End Sub

    ''' <summary>
    ''' Writes a fixed 36-byte prefix: 4 bytes for Type, 4 for UserId, 5 × 4 for the params and 8
    ''' for Param9. Each of the three strings then gets a one-byte presence flag, followed by the
    ''' string only when it is present.
    ''' </summary>
    Friend Sub Write(w As BinaryWriter)
        w.Write(CInt(Type))
        w.Write(UserId)
        w.Write(Param1)
        w.Write(Param2)
        w.Write(Param3)
        w.Write(Param4)
        w.Write(Param5)
        w.Write(Param9)
        ' The flag keeps Nothing apart from an empty string, and avoids passing Nothing to
        ' BinaryWriter.Write(String), which rejects it.
        w.Write(Message IsNot Nothing)
        If Message IsNot Nothing Then w.Write(Message)
        w.Write(Extra IsNot Nothing)
        If Extra IsNot Nothing Then w.Write(Extra)
        w.Write(Extra2 IsNot Nothing)
        If Extra2 IsNot Nothing Then w.Write(Extra2)
    End Sub

    Friend Shared Function Read(r As BinaryReader) As ZoomNodeMessage
        ' Type is read first so it can go to the one-argument constructor. CType does not check
        ' the value, so an unknown number still gives a message with that raw Type.
        Dim m As New ZoomNodeMessage(CType(r.ReadInt32(), ZoomNodeMessageType))
        m.UserId = r.ReadUInt32()
        m.Param1 = r.ReadInt32()
        m.Param2 = r.ReadInt32()
        m.Param3 = r.ReadInt32()
        m.Param4 = r.ReadInt32()
        m.Param5 = r.ReadInt32()
        m.Param9 = r.ReadInt64()
        ' A string whose flag reads False is never read and stays Nothing, matching what Write
        ' sent.
        If r.ReadBoolean() Then m.Message = r.ReadString()
        If r.ReadBoolean() Then m.Extra = r.ReadString()
        If r.ReadBoolean() Then m.Extra2 = r.ReadString()
        Return m
    End Function
End Class

''' <summary>
''' Carries one decoded message to MessageReceived handlers, which ZoomNode raises on its background
''' reader thread.
''' </summary>
Public Class ZoomNodeMessageEventArgs
    Inherits EventArgs

    Private m_Message As ZoomNodeMessage

    Public Sub New(msg As ZoomNodeMessage)
        m_Message = msg
    End Sub

    Public ReadOnly Property Message As ZoomNodeMessage
        Get
            Return m_Message
        End Get
    End Property
End Class
