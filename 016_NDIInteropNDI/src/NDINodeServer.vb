' Runs in the host process and drives one helper process through a pipe and a shared section, both
' named by a fresh GUID. The constructor creates the pipe and section, launches the helper with
' that GUID, waits up to 5 s for it to connect and then sends the source description. Receive
' sends a request, blocks on the reply and builds an NDIFrame whose data points into the shared
' section. The helper overwrites that section on the next Receive.
Imports System.IO.Pipes
Imports System.Threading
Imports System.Text

Public Class NDINodeServer
    Inherits NDINodeBase

    Private m_Server As NamedPipeServerStream
    Private m_Name As String = ""
    Private m_Wait As IAsyncResult = Nothing
    Private m_Process As Process = Nothing

    Public Sub New(ByVal nodeFilename As String, ByVal src As NDISource, ByVal preferUYVY As Boolean)
        MyBase.New()

        ' A unique name lets several nodes run side by side without sharing a pipe or section.
        m_Name = Guid.NewGuid().ToString()

        m_Server = New NamedPipeServerStream(m_Name, PipeDirection.InOut, 1, PipeTransmissionMode.Message, PipeOptions.Asynchronous)
        m_Stream = m_Server

        ' The section must exist before the helper starts, because the helper only opens it.
        SetupMapping(True, m_Name)
        StartProcess(nodeFilename)

        m_Wait = m_Server.BeginWaitForConnection(AddressOf _Connected, Nothing)

        ' On timeout, the pipe and mapping are released before throwing.
        If Not m_Wait.AsyncWaitHandle.WaitOne(TIMEOUT) Then
            DisposeInternal()

            Throw New NDIException("Unable to connect to NDI Node.")
        End If

        ' Message read mode makes each Read return one whole reply of 48 or 8 bytes.
        m_Server.ReadMode = PipeTransmissionMode.Message

        ' Write the source information
        SendSource(src, preferUYVY)
    End Sub

    Public Sub SendTally(ByVal program As Boolean, ByVal preview As Boolean)
        ' Booleans concatenate as "True" or "False", which is what the helper's Boolean.Parse
        ' expects.
        WriteString("Tally," & program & "," & preview)
    End Sub

    Public Sub SendMetaData(ByVal xml As String)
        WriteString("MetaData," & xml)
    End Sub

    Public Function Receive(ByVal timeout_ms As Integer) As NDIFrame
        WriteString("Receive," & timeout_ms.ToString())

        Dim bytes As Integer = ReadBytes()

        ' A 0-byte read means the pipe closed, so the helper is gone.
        If (bytes = 0) Then
            Throw New NDIException("NDI Node has failed.")
        End If

        If bytes = FRAME_LENGTH Then
            m_BufferStream.Position = 0

            Dim frame As New NDIFrame()
            frame.type = CType(m_BinaryReader.ReadInt32(), NDIFrameType)
            frame.timecode = m_BinaryReader.ReadInt64()
            frame.xres_samplerate = m_BinaryReader.ReadUInt32()
            frame.yres_channels = m_BinaryReader.ReadUInt32()
            frame.fourcc_no_samples = m_BinaryReader.ReadUInt32()
            frame.frame_rate_N = m_BinaryReader.ReadUInt32()
            frame.frame_rate_D = m_BinaryReader.ReadUInt32()
            frame.aspect_ratio = m_BinaryReader.ReadSingle()
            frame.stride = m_BinaryReader.ReadUInt32()
            frame.length = m_BinaryReader.ReadUInt32()
            ' Fields are read in the order the helper wrote them. The metadata pointer stays zero,
            ' so GetFrameXML returns Nothing for these frames.
            frame.progressive = m_BinaryReader.ReadBoolean()
            ' Points into the shared view, so the payload must be used or copied before the next
            ' Receive.
            frame.data = m_Data

            Return frame
        End If

        Return Nothing
    End Function

    Private Sub StartProcess(ByVal nodeFilename As String)
        Dim info As New ProcessStartInfo()
        info.FileName = nodeFilename
        ' The helper uses this GUID as both the pipe name and the section name.
        info.Arguments = m_Name
        info.WindowStyle = ProcessWindowStyle.Hidden
        m_Process = Process.Start(info)
    End Sub

    Private Sub _Connected(ByVal state As Object)
        ' The helper may connect before m_Wait is stored, so the result comes from the callback.
        m_Server.EndWaitForConnection(CType(state, IAsyncResult))
    End Sub

    Private Sub SendSource(ByVal src As NDISource, ByVal preferUYVY As Boolean)
        Dim sb As New StringBuilder()
        sb.AppendLine(src.Name)
        sb.AppendLine(src.IPAddress)
        sb.AppendLine(src.LowBandwidth)
        sb.AppendLine(src.AudioOnly)
        ' Five lines, in the order the helper reads them.
        sb.AppendLine(preferUYVY)

        WriteString(sb.ToString())
    End Sub
End Class
