''' <summary>
''' A VCFrame backed by a single VCMemoryBuffer of the requested length. GetBuffer ignores its index
''' and always returns that same buffer, and Info returns Nothing. Timestamp and Duration are plain
''' stored values that start at zero.
''' </summary>
Public Class VCMemoryFrame
    Inherits VCFrame

    Private m_Timestamp As Long = Nothing
    Private m_Duration As Long = Nothing
    Private m_Buffer As VCBuffer
    Public Overrides Property Timestamp() As Long
        Get
            Return m_Timestamp

        End Get
        Set(ByVal Value As Long)
            m_Timestamp = Value
        End Set
    End Property


    Public Overrides Property Duration() As Long
        Get
            Return m_Duration
        End Get
        Set(ByVal Value As Long)
            m_Duration = Value
        End Set
    End Property


    Public Sub New(ByVal len As Integer)
        m_Buffer = New VCMemoryBuffer(len)
    End Sub

    Public Overrides ReadOnly Property Info() As VCInfo
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function GetBuffer(ByVal index As Integer) As VCBuffer
        Return m_Buffer
    End Function

End Class
