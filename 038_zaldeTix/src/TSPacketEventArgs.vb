''' <summary>
''' Carries one chunk of muxer output to PacketEncoded handlers; BufferLength is the count of valid
''' bytes, passed separately from the array.
''' </summary>
Public Class TSPacketEventArgs
    Inherits EventArgs

    Public Sub New(ByVal b As Byte(), ByVal len As Integer)
        m_Buffer = b
        m_BufferLength = len
    End Sub

    Public ReadOnly Property Buffer As Byte()
        Get
            Return m_Buffer
        End Get
    End Property

    Public ReadOnly Property BufferLength As Integer
        Get
            Return m_BufferLength
        End Get
    End Property

    Private m_Buffer As Byte()
    Private m_BufferLength As Integer
End Class
