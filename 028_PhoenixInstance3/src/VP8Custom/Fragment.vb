' Holds one VP8 payload taken from an RTP packet, together with the values the Assembler needs to
' order it and to find the frame's bounds.
Imports Microsoft.VisualBasic
Imports VALMEBEX.IceLink

Namespace VP8Custom
    Friend Class Fragment
        Public Property Buffer() As DataBuffer
            Get
                Return m_Buffer
            End Get
            Set(value As DataBuffer)
                m_Buffer = value
            End Set
        End Property
        Private m_Buffer As DataBuffer

        ''' <summary>
        ''' Stored as a Long; the Assembler sorts on it and expects consecutive values within a
        ''' frame.
        ''' </summary>
        Public Property SequenceNumber() As Long
            Get
                Return m_SequenceNumber
            End Get
            Set(value As Long)
                m_SequenceNumber = value
            End Set
        End Property
        Private m_SequenceNumber As Long

        ''' <summary>
        ''' Set from the descriptor's start-of-partition bit.
        ''' </summary>
        Public Property First() As Boolean
            Get
                Return m_First
            End Get
            Set(value As Boolean)
                m_First = value
            End Set
        End Property
        Private m_First As Boolean

        ''' <summary>
        ''' Set from the RTP marker bit.
        ''' </summary>
        Public Property Last() As Boolean
            Get
                Return m_Last
            End Get
            Set(value As Boolean)
                m_Last = value
            End Set
        End Property
        Private m_Last As Boolean
    End Class
End Namespace
