''' <summary>
''' A decoded video frame. The receiver owns the frame and releases it.
''' </summary>
Public Class FrameArrivedEventArgs
    Inherits EventArgs

    Public Sub New(f As VCFrame)
        m_Frame = f
    End Sub

    Public ReadOnly Property Frame As VCFrame
        Get
            Return m_Frame
        End Get
    End Property

    Private m_Frame As VCFrame
End Class

''' <summary>
''' Decoded audio as interleaved floats.
''' </summary>
Public Class SamplesArrivedEventArgs
    Inherits EventArgs

    Public Sub New(s As VCSample)
        m_Sample = s
    End Sub

    Public ReadOnly Property Sample As VCSample
        Get
            Return m_Sample
        End Get
    End Property

    Private m_Sample As VCSample
End Class

''' <summary>
''' The payload of one packet of a received data stream.
''' </summary>
Public Class DataArrivedEventArgs
    Inherits EventArgs

    Public Sub New(d As VCData)
        m_Data = d
    End Sub

    Public ReadOnly Property Data As VCData
        Get
            Return m_Data
        End Get
    End Property

    Private m_Data As VCData
End Class
