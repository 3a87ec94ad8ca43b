' Adapts a Media Foundation IMFSample to a VCFrame. It either wraps an existing sample together
' with its first media buffer, or allocates a new sample backed by a memory buffer of a given
' length. Timing and key-frame state are read from and written to the sample. Dispose releases the
' buffer wrapper first and then the sample, both of which the frame owns.
Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

Public Class MFFrame
    Inherits VCFrame
    Protected m_Sample As IMFSample
    Protected m_Buffer As MFBuffer
    Private m_Info As VCInfo

    Public Sub New(s As IMFSample, info As VCInfo)
        m_Sample = s

        Dim b As IMFMediaBuffer = Nothing
        ' Only the first buffer is wrapped, so GetBuffer exposes just that buffer even if the
        ' sample holds more.
        s.GetBufferByIndex(0, b)
        m_Buffer = New MFBuffer(b)
        m_Info = info
    End Sub

    Public Sub New(length As Integer, info As VCInfo)
        Marshal.ThrowExceptionForHR(MFExtern.MFCreateSample(m_Sample))
        Dim buf As IMFMediaBuffer = Nothing
        Marshal.ThrowExceptionForHR(MFExtern.MFCreateMemoryBuffer(length, buf))
        ' The new buffer is attached to the sample and also wrapped. Its current length is then
        ' set to the full allocation, so readers see every byte.
        m_Sample.AddBuffer(buf)
        m_Buffer = New MFBuffer(buf)
        m_Buffer.SetCurrentLength(length)
        m_Info = info
    End Sub

    Public ReadOnly Property Sample As IMFSample
        Get
            Return m_Sample
        End Get
    End Property
    Public Overrides Property Timestamp As Long
        Get
            Dim l As Long = 0
            ' Media Foundation sample times are in 100-nanosecond units. If no time is set, l
            ' stays 0.
            m_Sample.GetSampleTime(l)
            Return l
        End Get
        Set(value As Long)
            m_Sample.SetSampleTime(value)
        End Set
    End Property

    Public Overrides Property Duration As Long
        Get
            Dim l As Long = 0
            m_Sample.GetSampleDuration(l)
            Return l
        End Get
        Set(value As Long)
            m_Sample.SetSampleDuration(value)
        End Set
    End Property

    Public Overrides ReadOnly Property KeyFrame As Boolean
        Get
            Dim result = 0
            ' Only a CleanPoint value of exactly 1 counts as a key frame. A missing attribute or a
            ' failed read gives False.
            If m_Sample.GetUINT32(MFAttributesClsid.MFSampleExtension_CleanPoint, result) = 0 AndAlso result = 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property Info As VCInfo
        Get
            Return m_Info
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        If m_Buffer IsNot Nothing Then
            m_Buffer.Dispose()
            m_Buffer = Nothing
        End If

        If m_Sample IsNot Nothing Then
            Marshal.ReleaseComObject(m_Sample)
            m_Sample = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' The index is ignored, and the single wrapped buffer is returned for every index.
    ''' </summary>
    Public Overrides Function GetBuffer(index As Integer) As VCBuffer
        Return m_Buffer
    End Function
End Class
