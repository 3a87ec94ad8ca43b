''' <summary>
''' Describes one stream of a source: its frame type and its index within the source.
''' </summary>
Public MustInherit Class VCInfo

    Private m_Type As VCFrameType
    Private m_StreamIndex As Integer

    Public Sub New(ByVal t As VCFrameType, ByVal indx As Integer)
        m_Type = t
        m_StreamIndex = indx
    End Sub
    Public ReadOnly Property StreamIndex() As Integer
        Get
            Return m_StreamIndex
        End Get
    End Property
    ''' <summary>
    ''' VC defines different frame types.  These types are Unknown, Audio, Data, Video, Subtitle.
    ''' </summary>
    Public ReadOnly Property FrameType() As VCFrameType
        Get
            Return m_Type
        End Get
    End Property


End Class
