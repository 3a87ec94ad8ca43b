' Pairs a received video frame with its buffer so NACKBuffer can key and reorder it by sequence
' number. DummyNACKFrame carries only a sequence number, with no frame or buffer, and overrides
' SequenceNumber to return it.
Imports VALMEBEX.IceLink

Public Class NACKFrame

    ''' <summary>
    ''' Original frame
    ''' </summary>
    ''' <remarks></remarks>
    Public Frame As VideoFrame

    ''' <summary>
    ''' Original buffer
    ''' </summary>
    ''' <remarks></remarks>
    Public Buffer As VideoBuffer

    Public Sub New(ByVal f As VideoFrame, ByVal b As VideoBuffer)
        Frame = f
        Buffer = b
    End Sub

    ''' <summary>
    ''' Sequence number
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property SequenceNumber As Int64
        Get
            ' Reads the buffer, so Buffer must be set.
            Return Buffer.SequenceNumber
        End Get
    End Property

    ''' <summary>
    ''' Timestamp
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overridable ReadOnly Property Timestamp As Int64
        Get
            ' Reads the frame, so Frame must be set.
            Return Frame.Timestamp
        End Get
    End Property

End Class

Public Class DummyNACKFrame
    Inherits NACKFrame

    Private m_Seq As Int64

    Public Sub New(ByVal seq As Int64)
        ' Frame and Buffer stay Nothing, so only SequenceNumber should be read from this type.
        MyBase.New(Nothing, Nothing)
        m_Seq = seq
    End Sub

    Public Overrides ReadOnly Property SequenceNumber As Int64
        Get
            Return m_Seq
        End Get
    End Property

End Class
