Imports System.Runtime.InteropServices

''' <summary>
''' The sending side of one connected socket.
''' </summary>
Public Class SRTSend
    Inherits SRTBase

    Private Const SRTS_CONNECTED As Integer = 5

    Public Sub New(sck As Integer)
        MyBase.New(sck)
    End Sub

    ''' <summary>
    ''' Live mode takes at most PACKET_SIZE bytes a call, so longer buffers go in pieces.
    ''' </summary>
    Public Sub Write(buf() As Byte, len As Integer)
        If len <= SRT.PACKET_SIZE Then
            Send(buf, len)
            Return
        End If
        Dim chunk(SRT.PACKET_SIZE - 1) As Byte
        For offset As Integer = 0 To len - 1 Step SRT.PACKET_SIZE
            Dim n = Math.Min(SRT.PACKET_SIZE, len - offset)
            Buffer.BlockCopy(buf, offset, chunk, 0, n)
            Send(chunk, n)
        Next
    End Sub

    Public Overrides Function IsConnected() As Boolean
        Return IsSocketConnected(m_Socket)
    End Function

    ''' <summary>
    ''' Reads SRTO_STATE; a closed socket (0) reads as not connected.
    ''' </summary>
    Friend Shared Function IsSocketConnected(sck As Integer) As Boolean
        If sck = 0 Then Return False
        Dim len As Integer = 4
        Dim p = Marshal.AllocHGlobal(len)
        Try
            If SRT.srt_getsockflag(sck, SRT.SRT_SOCKOPT.SRTO_STATE, p, len) <> 0 Then Return False
            Return Marshal.ReadInt32(p) = SRTS_CONNECTED
        Finally
            Marshal.FreeHGlobal(p)
        End Try
    End Function
End Class
