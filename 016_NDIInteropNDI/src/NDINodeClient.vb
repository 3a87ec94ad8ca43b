' Runs inside the helper process. It connects to the server's pipe, opens the server's shared
' section and reads a five-line source description. It then opens an NDIReceiveEx for that source
' and serves commands in a loop until the pipe closes. For each "Receive" it writes the frame
' payload into the shared section and replies with a 48-byte header, or with an 8-byte reply when
' no frame arrived. "Tally" and "MetaData" commands are forwarded to the receiver.
Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

Public Class NDINodeClient
    Inherits NDINodeBase

    Private m_Client As NamedPipeClientStream

    Public Sub New(ByVal pipeName As String)
        MyBase.New()

        ' Server "." is the local machine. The pipe name is the GUID the server passed on the
        ' command line.
        m_Client = New NamedPipeClientStream(".", pipeName, PipeDirection.InOut, PipeOptions.None)
        m_Stream = m_Client

        ' Opens the existing section. This works because the server creates it before starting
        ' this process.
        SetupMapping(False, pipeName)
    End Sub

    ''' <summary>
    ''' Splits at the first comma only, so "Tally,True,False" gives "Tally" and "True,False", and
    ''' commas inside XML survive. Text with no comma leaves both parts Nothing, which matches no
    ''' case and is ignored.
    ''' </summary>
    Private Function ParseCommand(ByVal args As String) As String()
        Dim res(1) As String
        If (args.Contains(",")) Then
            Dim index As Integer = args.IndexOf(",")
            res(0) = args.Substring(0, index)
            res(1) = args.Substring(index + 1)
        End If
        Return res
    End Function

    Public Sub Begin()
        m_Client.Connect(TIMEOUT)
        ' Load the source data
        Dim data As String = ReadString()

        If (data IsNot Nothing) Then
            Console.WriteLine(data)

            Dim src As New NDISource
            Using r As New StringReader(data)
                ' The line order must match NDINodeServer.SendSource. Each line is converted
                ' implicitly from its text, so "True" becomes True.
                src.Name = r.ReadLine()
                src.IPAddress = r.ReadLine()
                src.LowBandwidth = r.ReadLine()
                src.AudioOnly = r.ReadLine()
                Dim preferUYVY As Boolean = r.ReadLine()

                Using recv As New NDIReceiveEx(src, preferUYVY)
                    While True
                        Dim line As String = ReadString()
                        ' Returning leaves both Using blocks, which disposes the receiver.
                        If (line Is Nothing) Then Return

                        Dim cmd() As String = ParseCommand(line)
                        Select Case cmd(0)
                            Case "Tally"
                                Dim values() As String = cmd(1).Split(","c)
                                Dim progID As Boolean = Boolean.Parse(values(0))
                                Dim prevID As Boolean = Boolean.Parse(values(1))
                                recv.SendTally(progID, prevID)

                            Case "MetaData"
                                recv.SendMetaData(cmd(1))

                            Case "Receive"
                                Dim timeoutMs As Integer = Integer.Parse(cmd(1))
                                Dim frame As NDIFrame = recv.Receive(timeoutMs)
                                If (frame IsNot Nothing) Then
                                    ' Each header is written from the start of m_Buffer.
                                    m_BufferStream.Position = 0
                                    m_BinaryWriter.Write(CInt(frame.type))
                                    m_BinaryWriter.Write(frame.timecode)
                                    m_BinaryWriter.Write(frame.xres_samplerate)
                                    m_BinaryWriter.Write(frame.yres_channels)
                                    m_BinaryWriter.Write(frame.fourcc_no_samples)
                                    m_BinaryWriter.Write(frame.frame_rate_N)
                                    m_BinaryWriter.Write(frame.frame_rate_D)
                                    m_BinaryWriter.Write(frame.aspect_ratio)
                                    m_BinaryWriter.Write(frame.stride)
                                    m_BinaryWriter.Write(frame.length)
                                    ' 45 bytes have been written. WriteBytes sends 48, and the
                                    ' last 3 are whatever the buffer already held.
                                    m_BinaryWriter.Write(frame.progressive)

                                    ' Options are: Video (progressive / interleaved), Audio (planar), Metadata (all frames)
                                    Dim size As Integer = 0
                                    Select Case frame.type
                                        Case NDIFrameType.Video
                                            ' Video payload is stride × height: 3840 × 1080 =
                                            ' 4,147,200 bytes. Audio assumes 4 bytes per sample in
                                            ' back-to-back channel planes: 1024 samples × 2
                                            ' channels × 4 = 8,192 bytes.
                                            size = frame.stride * frame.yres_channels
                                        Case NDIFrameType.Audio
                                            size = frame.fourcc_no_samples * frame.yres_channels * 4
                                        Case NDIFrameType.Metadata
                                            size = frame.length
                                    End Select

                                    ' An empty payload or one over 32 MB is not copied, but the
                                    ' header is still sent.
                                    If (size > 0 AndAlso size <= NDINodeBase.MAX_FRAME_SIZE) Then
                                        Kernel32.CopyMemory(m_Data, frame.data, size)
                                    End If

                                    WriteBytes(FRAME_LENGTH)
                                Else
                                    WriteBytes(NULL_FRAME_LENGTH)
                                End If
                        End Select
                    End While
                End Using
            End Using
        End If
    End Sub


End Class
