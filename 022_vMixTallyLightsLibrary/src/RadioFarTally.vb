' Sends tally states as UDP datagrams to the address in the settings on port 9101. Each packet is
' eight fixed bytes followed by two bitmask bytes, and Create builds a sender only when a marker
' file exists in the common application data folder.
Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports Microsoft.Win32.SafeHandles
Imports System.Threading.Thread
Imports System.Runtime.InteropServices.Marshal
Imports System.Environment


Class RadioFarTally
    Inherits TallyLightsBase
    Dim m_Client As UdpClient
    Dim m_IP As IPEndPoint
    ''' <summary>
    ''' Bytes 8 and 9 hold the bitmasks; the constructor sends this buffer once with both at zero.
    ''' </summary>
    Dim m_Buffer() As Byte = New Byte() {&H57, &H69, &H5A, &H6E, &H54, &H61, &H4C, &H79, 0, 0}

    Sub New()
        m_Client = New UdpClient
        m_Client.EnableBroadcast = True
        m_IP = New IPEndPoint(IPAddress.Parse(My.Settings.RadioFarAddress), 9101)
        m_Client.Connect(m_IP)
        m_Client.Send(m_Buffer, m_Buffer.Length)
    End Sub

    Public Overrides Sub Send(state() As Integer)
        If (state IsNot Nothing) Then
            Dim tally1, tally2 As Integer
            tally1 = 0 : tally2 = 0
            Dim i As Integer
            For i = 0 To state.Length - 1
                ' Only the first eight states fit the one-byte masks.
                If (i > 7) Then
                    Exit For
                End If
                ' State i sets bit i, a 2 in byte 9 and a 1 in byte 8: states {1, 0, 2} give byte
                ' 8 = 1 and byte 9 = 4.
                If (state(i) = 2) Then
                    tally1 = tally1 Or CInt(Math.Pow(2, i))
                ElseIf (state(i) = 1) Then
                    tally2 = tally2 Or CInt(Math.Pow(2, i))
                End If
            Next
            Me.m_Buffer(8) = CByte(tally2)
            Me.m_Buffer(9) = CByte(tally1)
            Me.m_Client.Send(Me.m_Buffer, Me.m_Buffer.Length)
        End If

    End Sub

    Public Sub Close()
        m_Client.Close()
    End Sub

    Public Shared Function Create(ByRef t As RadioFarTally) As Boolean
        Dim m = GetFolderPath(SpecialFolder.CommonApplicationData) & "\vMix\radiofartally.txt"
        If (File.Exists(m)) Then
            ' A previous sender's socket is closed before it is replaced.
            If (t IsNot Nothing) Then
                t.m_Client.Close()
            End If
            t = New RadioFarTally
            Return True
        End If
        Return False
    End Function
End Class
