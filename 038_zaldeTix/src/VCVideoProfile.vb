''' <summary>
''' Holds one set of video encoding settings (frame size, frame rate, bit rate, key frame interval
''' and a profile number) on top of the name kept by VCProfile; the values are checked and stored
''' once in the constructor and then exposed only through read-only properties.
''' </summary>
Public Class VCVideoProfile
    Inherits VCProfile

    Private m_Size As VCSize
    Private m_FrameRate As Integer
    Private m_BitRate As Integer
    Private m_KeyFrameInterval As Integer
    Private m_Profile As Integer

    ''' <summary>
    ''' Width, Height, fr, br and kfi must each be greater than zero or a VCException is thrown.
    ''' prof is stored without checks.
    ''' </summary>
    Public Sub New(ByVal szName As String, ByVal sz As VCSize, ByVal fr As Integer, ByVal br As Integer, ByVal kfi As Integer, ByVal prof As Integer)
        MyBase.New(szName)

        ' Or does not short-circuit, so both Width and Height are read; either one at zero or
        ' below, e.g. 640x0, rejects the size.
        If sz.Width <= 0 Or sz.Height <= 0 Then
            Throw New VCException("Invalid Video Size")
        End If
        If fr <= 0 Then
            Throw New VCException("Invalid Frame Rate")
        End If
        If br <= 0 Then
            Throw New VCException("Invalid Bit Rate")
        End If
        If kfi <= 0 Then
            Throw New VCException("Invalid Key Frame Interval")
        End If

        ' Fields are assigned only after every check has passed.
        m_Size = sz
        m_FrameRate = fr
        m_BitRate = br
        m_KeyFrameInterval = kfi
        m_Profile = prof

    End Sub
    Public ReadOnly Property Size() As VCSize
        Get
            Return m_Size

        End Get

    End Property
    Public ReadOnly Property FrameRate() As Integer
        Get
            Return m_FrameRate
        End Get
    End Property
    Public ReadOnly Property BitRate() As Integer
        Get
            Return m_BitRate
        End Get

    End Property
    Public ReadOnly Property Profile() As Integer
        Get
            Return m_Profile
        End Get
    End Property

    ''' <summary>
    ''' The constructor rejects values below 1, so this is never zero for a constructed profile.
    ''' </summary>
    Public ReadOnly Property KeyFrameInterval() As Integer
        Get
            Return m_KeyFrameInterval
        End Get
    End Property
End Class
