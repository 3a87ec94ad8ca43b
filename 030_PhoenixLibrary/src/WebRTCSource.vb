' Encodes UYVY frames once with a single codec and sends the result to every attached session. The
' session array is replaced, never changed in place, under a lock, so frame writing can loop over
' a snapshot without locking. Frames are encoded only while at least one session is connected.
' Timestamps are scaled by 90/10000 before encoding, and a key-frame request from any session
' makes the codec produce a key frame.
Imports PhoenixLibrary.D3D9Interop
''' <summary>
''' A WebRTC video source.
''' </summary>
''' <remarks></remarks>
Public Class WebRTCSource
    Inherits WebRTCBase

    Private m_VideoCodec As WebRTCVideoCodec

    ''' <summary>
    ''' This array is never changed in place; AddSession and RemoveSession build a new array and
    ''' assign it.
    ''' </summary>
    Private m_Sessions() As WebRTCSession = {}
    Private ReadOnly m_SessionsLock As New Object()

    Private m_Size As System.Drawing.Size
    Private m_UYVY As UYVYBuffer

    Private m_Bitrate As Integer

    Public Sub New(ByVal sz As System.Drawing.Size, ByVal videoBitRate As Integer, ByVal codecName As String)
        MyBase.New()
        m_Size = sz
        m_VideoCodec = WebRTCVideoCodec.Create(codecName)
        m_VideoCodec.SetBitrate(videoBitRate)
        m_VideoCodec.Initialize(True)
        m_Bitrate = videoBitRate
        ' UYVY uses 2 bytes per pixel, which gives a starting stride of width*2. Each WriteVideo
        ' call replaces the buffer and the stride.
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
    Public ReadOnly Property Size As System.Drawing.Size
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
    Public Sub AddSession(ByVal s As WebRTCSession)
        SyncLock m_SessionsLock
            Dim lst As New List(Of WebRTCSession)
            lst.AddRange(m_Sessions)
            ' Adding a session that is already present leaves the array unchanged.
            If lst.Contains(s) = False Then
                lst.Add(s)
                m_Sessions = lst.ToArray()
            End If
        End SyncLock
    End Sub
    Public Sub RemoveSession(ByVal s As WebRTCSession)
        SyncLock m_SessionsLock
            Dim lst As New List(Of WebRTCSession)
            lst.AddRange(m_Sessions)
            If lst.Contains(s) Then
                lst.Remove(s)
            End If
            ' The array is rebuilt even when the session was not found.
            m_Sessions = lst.ToArray()
        End SyncLock
    End Sub
    Public Function GetSessions() As WebRTCSession()
        SyncLock m_SessionsLock
            ' A copy is returned so callers cannot change the internal array.
            Return m_Sessions.ToArray()
        End SyncLock
    End Function
    Public Function ContainsSession(ByVal s As WebRTCSession) As Boolean
        SyncLock m_SessionsLock
            If m_Sessions.Contains(s) Then
                Return True
            Else
                Return False
            End If
        End SyncLock
    End Function
    Private ReadOnly Property IsConnected As Boolean
        Get
            ' This reads without the lock. That is enough here because a published array is never
            ' changed, only replaced.
            Dim sessions As WebRTCSession() = m_Sessions
            If sessions IsNot Nothing Then
                For Each s As WebRTCSession In sessions
                    If s.IsConnected Then
                        Return True
                    End If
                Next
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only one buffer source is set at a time: the managed overload clears NativeBuffer, and the
    ''' native overload clears Buffer.
    ''' </summary>
    Public Sub WriteVideo(ByVal timestamp As Long, ByVal uyvy As Byte(), ByVal stride As Integer)
        If IsConnected Then
            m_UYVY.Buffer = uyvy
            m_UYVY.NativeBuffer = Nothing
            m_UYVY.Stride = stride
            WriteVideo(timestamp)
        End If
    End Sub
    Public Sub WriteVideo(ByVal timestamp As Long, ByVal uyvy As IntPtr, ByVal stride As Integer)
        If IsConnected Then
            m_UYVY.Buffer = Nothing
            m_UYVY.NativeBuffer = uyvy
            m_UYVY.Stride = stride
            WriteVideo(timestamp)
        End If
    End Sub

    Private Sub WriteVideo(ByVal timestamp As Long)
        ' Multiplying first keeps precision. An input of 10,000,000 becomes 900,000,000/10000 =
        ' 90,000. The / operator divides as Double, and the result is rounded back to Long.
        timestamp *= 90L
        timestamp = timestamp / 10000
        m_UYVY.Timestamp = timestamp
        Dim encodedVideo As WebRTCData = m_VideoCodec.Encode(m_UYVY)
        If encodedVideo IsNot Nothing Then
            encodedVideo.Timestamp = timestamp
            For Each s As WebRTCSession In m_Sessions
                ' Calling ForceKeyFrame on the session consumes its flag. The frame is already
                ' encoded, so the codec request applies to a later Encode, and every session
                ' receives this same frame.
                If s.ForceKeyFrame = True Then
                    m_VideoCodec.ForceKeyFrame()
                End If
                s.WriteVideo(encodedVideo, m_Size)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Disposes the codec and drops the sessions without disposing them.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_VideoCodec IsNot Nothing Then
            m_VideoCodec.Dispose()
            m_VideoCodec = Nothing
        End If
        SyncLock m_SessionsLock
            m_Sessions = {}
        End SyncLock
    End Sub
End Class
