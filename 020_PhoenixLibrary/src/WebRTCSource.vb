' Encodes each UYVY frame once and sends the same encoded data to every registered WebRTCSession.
' The session list is an array that AddSession and RemoveSession replace under a lock, so the
' video path reads a snapshot without locking. Frames are encoded only while at least one session
' is connected. A key-frame request from any session is passed to the codec, and the codec decides
' when to honor it.
Imports System.Drawing

Public Class WebRTCSource
	Inherits WebRTCBase

    Private m_VideoCodec As WebRTCVideoCodec
    ''' <summary>
    ''' Copy-on-write: the array is never modified in place, only replaced, so a reference read
    ''' outside the lock stays consistent for the whole loop.
    ''' </summary>
    Private m_Sessions() As WebRTCSession = {}
    Private ReadOnly m_SessionsLock As New Object()
    Private m_Size As Size
    ''' <summary>
    ''' One reusable frame descriptor with a default stride of width*2, since UYVY uses 2 bytes per
    ''' pixel; each WriteVideo overwrites its buffer, stride and timestamp.
    ''' </summary>
    Private m_UYVY As UYVYBuffer
    Private m_Bitrate As Integer

    Public Sub New(sz As Size, videoBitRate As Integer, codecName As String)
        m_Size = sz
        m_VideoCodec = WebRTCVideoCodec.Create(codecName)
        m_VideoCodec.SetBitrate(videoBitRate)
        m_VideoCodec.Initialize(True)
        m_Bitrate = videoBitRate

        m_UYVY = New UYVYBuffer(sz.Width, sz.Height, sz.Width * 2, Nothing, Nothing)
    End Sub

    Public ReadOnly Property CodecName As String
        Get
            Return m_VideoCodec.Name
        End Get
    End Property

    Public Property Bitrate As Integer
        Get
            Return m_Bitrate
        End Get
        Set(value As Integer)
            m_VideoCodec.SetBitrate(value)
            m_Bitrate = value
        End Set
    End Property

    Public ReadOnly Property Size As Size
        Get
            Return m_Size
        End Get
    End Property

    Public ReadOnly Property SessionCount As Integer
        Get
            SyncLock m_SessionsLock
                Return m_Sessions.Length
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' A duplicate add is ignored. A newly added session gets a key-frame request so its first
    ''' delivered frames can be decoded.
    ''' </summary>
    Public Sub AddSession(s As WebRTCSession)
        SyncLock m_SessionsLock
            Dim rs As New List(Of WebRTCSession)
            rs.AddRange(m_Sessions)
            If (rs.Contains(s) = False) Then
                rs.Add(s)
                m_Sessions = rs.ToArray()
                s.SetForceKeyFrame()
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' The array is rebuilt even when the session is absent, so removing an unknown session leaves
    ''' the contents unchanged.
    ''' </summary>
    Public Sub RemoveSession(s As WebRTCSession)
        SyncLock m_SessionsLock
            Dim rs As New List(Of WebRTCSession)
            rs.AddRange(m_Sessions)
            If (rs.Contains(s)) Then
                rs.Remove(s)
            End If
            m_Sessions = rs.ToArray()
        End SyncLock
    End Sub

    Public Function GetSessions() As WebRTCSession()
        SyncLock m_SessionsLock
            Return m_Sessions.ToArray()
        End SyncLock
    End Function

    Public Function ContainsSession(s As WebRTCSession) As Boolean
        SyncLock m_SessionsLock
            If (m_Sessions.Contains(s)) Then
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Reads the array reference once without the lock and returns True as soon as any session
    ''' reports a connection.
    ''' </summary>
    Private ReadOnly Property IsConnected As Boolean
        Get
            Dim ss = m_Sessions
            If (ss IsNot Nothing) Then
                For Each z In ss
                    If (z.IsConnected) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only one of Buffer and NativeBuffer is set at a time; the other is cleared so the codec
    ''' reads from the right source.
    ''' </summary>
    Public Sub WriteVideo(timestamp As Long, uyvy() As Byte, stride As Integer)
        If (IsConnected) Then
            m_UYVY.Buffer = uyvy
            m_UYVY.NativeBuffer = IntPtr.Zero
            m_UYVY.Stride = stride
            WriteVideo(timestamp)
        End If
    End Sub

    Public Sub WriteVideo(timestamp As Long, uyvy As IntPtr, stride As Integer)
        If (IsConnected) Then
            m_UYVY.Buffer = Nothing
            m_UYVY.NativeBuffer = uyvy
            m_UYVY.Stride = stride
            WriteVideo(timestamp)
        End If
    End Sub

    ''' <summary>
    ''' Encode may return Nothing, and then no session receives anything. The key-frame check runs
    ''' only after the frame has been encoded, so a request affects a later frame, and any one
    ''' session's request triggers ForceKeyFrame for all.
    ''' </summary>
    Private Sub WriteVideo(timestamp As Long)
        m_UYVY.TimestampTicks = timestamp

        Dim encodedData = m_VideoCodec.Encode(m_UYVY)

        If (encodedData IsNot Nothing) Then
            encodedData.Timestamp = m_UYVY.TimestampTicks

            Dim ss = m_Sessions
            If (ss IsNot Nothing) Then
                For Each z In ss
                    If (z.GetForceKeyFrame) Then
                        m_VideoCodec.ForceKeyFrame()
                    End If

                    z.WriteVideo(encodedData, m_Size)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sessions are dropped from the list but not disposed here; they belong to their creators.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If (m_VideoCodec IsNot Nothing) Then
            m_VideoCodec.Dispose()
            m_VideoCodec = Nothing
        End If

        SyncLock m_SessionsLock
            m_Sessions = {}
        End SyncLock
    End Sub
End Class
