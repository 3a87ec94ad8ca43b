' Three unrelated helpers for a media link, sharing no state. BandwidthEstimator turns a stream of
' loss and bandwidth reports into a current bitrate clamped to 300–2000. ConnectionInfo uses
' reflection to read non-public transport fields from a Connection and lists each active remote
' endpoint as "address:port". IceLink3H264Packetizer adapts one library H264 packetizer and one
' depacketizer to the IceLink3Packetizer base by forwarding frame and SDP calls to them.
Imports System.Reflection

Imports VALMEBEX
Imports VALMEBEX.IceLink


Public Class BandwidthEstimator
    Public Const MIN_BANDWIDTH As Integer = 300
    Public Const MAX_BANDWIDTH As Integer = 2000

    Private Const MAX_THRESHOLD As Single = 0.7F
    Private Const ADD_SECONDS As Integer = 3
    Private Const RESET_SECONDS As Integer = 5

    Private Const ESTIMATE_LOSS As Single = 0.05F
    Private Const RESET_LOSS As Single = 0.5F

    Private m_MaxBandwidth As Integer = MAX_BANDWIDTH
    Private m_CurBandwidth As Integer = MIN_BANDWIDTH
    Private m_Estimated As Boolean = False
	''' <summary>
	''' Highest positive bandwidth seen on a growth step; it starts at MIN_BANDWIDTH, so loss before
	''' any growth cannot create an estimate.
	''' </summary>
	Private m_MaxReportedBandwidth As Long = 300
	''' <summary>
	''' Cap on growth once m_Estimated is set; kept only until Reset.
	''' </summary>
	Private m_EstimatedBandwidth As Long = 300
    Private m_NoLossCount As Integer = 0
    Private m_LossCount As Integer = 0

    Public ReadOnly Property CurrentBandwidth() As Integer
        Get
            Return m_CurBandwidth
        End Get
    End Property

    Public Sub Reset()
        m_CurBandwidth = MIN_BANDWIDTH
        m_MaxBandwidth = MAX_BANDWIDTH
        m_Estimated = False
        m_NoLossCount = 0
        m_LossCount = 0
		m_EstimatedBandwidth = 300
		m_MaxReportedBandwidth = 300
    End Sub

    ''' <summary>
    ''' Loss above 5% ends any no-loss streak. The first such report after growth fixes an estimate
    ''' at 70% of the best bandwidth seen, for example 1000 gives 700. After that, a loss above 50%,
    ''' or a fifth loss report in a row, restarts everything.
    ''' </summary>
    Public Sub Report(ByVal loss As Single, ByVal bandwidth As Long)

        If (loss > ESTIMATE_LOSS) Then '5% loss
            m_NoLossCount = 0
            m_LossCount += 1

            ' With m_MaxReportedBandwidth still at 300, this is false, so early loss goes straight
            ' to the reset test.
            If (Not m_Estimated And m_MaxReportedBandwidth > MIN_BANDWIDTH) Then
                'First loss, we'll set our estimate to 70% of our bandwidth

                Dim estimate As Integer = CInt(m_MaxReportedBandwidth * MAX_THRESHOLD)
                SetBandwidth(estimate)
                m_Estimated = True
                m_EstimatedBandwidth = estimate
            ElseIf (loss > RESET_LOSS Or m_LossCount >= RESET_SECONDS) Then
                'Heavy loss or repeated loss: restart the estimator.

                Reset()

                m_LossCount = 0
            End If
        Else
            ' A loss-free report with no positive bandwidth returns before the counters change, so
            ' it neither breaks a loss streak nor counts toward growth.
            If (Not bandwidth > 0) Then Exit Sub
            m_NoLossCount += 1
            m_LossCount = 0

            ' Growth happens only on every third loss-free report in a row, and the counter
            ' restarts after each step.
            If (m_NoLossCount >= ADD_SECONDS) Then

                m_NoLossCount = 0

                'making convincing progress
                If (bandwidth > m_MaxReportedBandwidth) Then
                    m_MaxReportedBandwidth = bandwidth
                End If

                ' Aims 20% above the best bandwidth seen, for example 1000 gives 1200; once an
                ' estimate exists, that is lowered to the estimate, for example 700.
                Dim bw As Integer = CInt(m_MaxReportedBandwidth * 1.2)


                If (bw > m_EstimatedBandwidth And m_Estimated) Then
                    bw = CInt(m_EstimatedBandwidth)
                End If

                SetBandwidth(bw)
			End If
        End If

    End Sub

    ''' <summary>
    ''' Every bitrate change goes through here, so CurrentBandwidth always stays between
    ''' MIN_BANDWIDTH and MAX_BANDWIDTH.
    ''' </summary>
    Private Sub SetBandwidth(ByVal value As Integer)

        If (value < MIN_BANDWIDTH) Then value = MIN_BANDWIDTH
        If (value > MAX_BANDWIDTH) Then value = MAX_BANDWIDTH

        m_CurBandwidth = value

    End Sub


End Class

Friend Class ConnectionInfo
    ''' <summary>
    ''' Reads the private _IceTransports field and treats it late-bound as a string-keyed
    ''' collection. For each transport it reads _ActiveCandidatePair and formats its Remote
    ''' endpoint. A Nothing connection, missing field or missing pair is skipped, and any exception
    ''' stops the walk and returns what was gathered so far.
    ''' </summary>
    Public Shared Function GetActiveConnections(ByVal c As Connection) As String()
        Dim list As New List(Of String)

        Try

            'get the _IceTransports member:
            If (Not c Is Nothing) Then
                Dim m As FieldInfo = c.GetType().GetField("_IceTransports", BindingFlags.Instance Or BindingFlags.NonPublic)
                If (Not m Is Nothing) Then
                    Dim o As Object = m.GetValue(c)
                    If (Not o Is Nothing) Then
                        ' Keys and Item are resolved at run time on Object, which needs Option
                        ' Strict Off.
                        For Each k As String In o.Keys
                            Dim val As Object = o.Item(k)
                            If (Not val Is Nothing) Then

                                'get the active candidate pair
                                Dim acp_m As FieldInfo = val.GetType().GetField("_ActiveCandidatePair", BindingFlags.Instance Or BindingFlags.NonPublic)
                                If (Not acp_m Is Nothing) Then

                                    Dim acp As Object = acp_m.GetValue(val)
                                    If (Not acp Is Nothing) Then
                                        Dim remote As Object = acp.Remote()
                                        If (Not remote Is Nothing) Then
                                            list.Add(remote.IPAddress & ":" & remote.Port)
                                        End If

                                    End If

                                End If

                            End If

                        Next
                    End If
                End If
            End If
        Catch ex As Exception
        End Try

        Return list.ToArray


    End Function
End Class


Friend Class IceLink3H264Packetizer
    Inherits IceLink3Packetizer

    ''' <summary>
    ''' Inner subclasses expose the library's DoProcessFrame and DoProcessSdpMediaDescription
    ''' through public methods the outer class can call.
    ''' </summary>
    Private Class H264Packetizer
        Inherits VALMEBEX.IceLink.H264.Packetizer
        Public Sub New()
        End Sub
        Public Sub Packetize(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer)
            Me.DoProcessFrame(frame, inputBuffer)
        End Sub
    End Class

    Private Class H264Depacketizer
        Inherits VALMEBEX.IceLink.H264.Depacketizer
        Public Sub New()
            MyBase.New()
            ' Set in the constructor so it is in place before any frame arrives.
            Me.DelayDepacketizeOnPendingKeyFrame = False
        End Sub


        Public Sub CustomDepacketize(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer)
            Me.DoProcessFrame(frame, inputBuffer)
        End Sub


        Public Sub ProcessSdpMediaDescription( _
         ByVal mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, _
         ByVal isOffer As Boolean, _
         ByVal isLocalDescription As Boolean)

            Me.DoProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)
        End Sub

        ''' <summary>
        ''' Does not pass the frame on through the base; it only calls Keep on the last buffer,
        ''' which Depacketize then reads from frame.LastBuffer.
        ''' </summary>
        Protected Overrides Sub RaiseFrame(ByVal frame As VALMEBEX.IceLink.VideoFrame)
            If (Not frame.LastBuffer Is Nothing) Then
                frame.LastBuffer.Keep()
            End If
        End Sub
    End Class

    Private m_Pack As H264Packetizer = New H264Packetizer()
    Private m_Depack As H264Depacketizer = New H264Depacketizer()

    ''' <summary>
    ''' SDP goes to the depacketizer only; the packetizer never receives it.
    ''' </summary>
    Public Overloads Overrides Sub ProcessSdpMediaDescription( _
     ByVal mediaDescription As VALMEBEX.IceLink.Sdp.MediaDescription, _
     ByVal isOffer As Boolean, _
     ByVal isLocalDescription As Boolean)
        m_Depack.ProcessSdpMediaDescription(mediaDescription, isOffer, isLocalDescription)
    End Sub

    Public Overloads Overrides Sub Packetize(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer)
        m_Pack.Packetize(frame, inputBuffer)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns data only when the last buffer is no longer in packetized format, meaning a frame
    ''' has been reassembled. Otherwise, or after Destroy, it returns Nothing.
    ''' </summary>
    Public Overloads Overrides Function Depacketize(ByVal frame As VALMEBEX.IceLink.VideoFrame, ByVal inputBuffer As VALMEBEX.IceLink.VideoBuffer) As VALMEBEX.IceLink.DataBuffer
        If (Not m_Depack Is Nothing) Then
            m_Depack.CustomDepacketize(frame, inputBuffer)

            Dim l As VALMEBEX.IceLink.VideoBuffer = frame.LastBuffer
            If (Not l Is Nothing AndAlso Not l.Format.IsPacketized) Then
                Dim d As VALMEBEX.IceLink.DataBuffer = l.DataBuffer
                Return d
            End If

        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Sets both fields to Nothing after destroying them, so a second call does nothing.
    ''' </summary>
    Public Overloads Overrides Sub Destroy()
        If (Not m_Pack Is Nothing) Then
            m_Pack.Destroy()
            m_Pack = Nothing
        End If
        If (Not m_Depack Is Nothing) Then
            m_Depack.Destroy()
            m_Depack = Nothing
        End If
    End Sub

End Class
