''' <summary>
''' Describes a video stream with its pixel format, size, frame interval, per-buffer strides and
''' display rectangle, all set at construction. BufferCount is the length of the strides array
''' passed in, and GetBufferStride reads that array directly, so valid indexes run from 0 to
''' BufferCount - 1. For example, with strides {1920, 960, 960}, BufferCount is 3 and
''' GetBufferStride(1) returns 960. The array reference is stored as given, so later changes the
''' caller makes to it show through.
''' </summary>
Public Class VCVideoInfo
    Inherits VCInfo
    Private m_VideoFormat As VCVideoFormat
    Private m_Size As VCSize
    Private m_Strides() As Integer
    Private m_DisplayRectangle As VCRectangle
    Private m_Interval As Integer

    Public Sub New(ByVal streamIndex As Integer, ByVal fmt As VCVideoFormat, ByVal sz As VCSize, ByVal interval As Integer, ByVal strides() As Integer, ByVal displayRect As VCRectangle)
        MyBase.New(VCFrameType.Video, streamIndex)
        m_VideoFormat = fmt
        m_Size = sz
        m_Strides = strides
        m_DisplayRectangle = displayRect
        m_Interval = interval
    End Sub
    Public ReadOnly Property BufferCount() As Integer
        Get
            Return m_Strides.Length
        End Get
    End Property
    Public Function GetBufferStride(ByVal index As Integer) As Integer
        Return m_Strides(index)
    End Function

    Public ReadOnly Property Format() As VCVideoFormat
        Get
            Return m_VideoFormat
        End Get
    End Property
    Public ReadOnly Property Size() As VCSize
        Get
            Return m_Size
        End Get
    End Property
    Public ReadOnly Property Interval() As Integer
        Get
            Return m_Interval

        End Get
    End Property

    Public ReadOnly Property DisplayRectangle() As VCRectangle
        Get
            Return m_DisplayRectangle
        End Get
    End Property

End Class
