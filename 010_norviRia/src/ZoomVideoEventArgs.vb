''' <summary>
''' Width and height come from the callback's shared fields, and Type is cast from the native
''' Status value.
''' </summary>
Public Class ZoomVideoEventArgs

    Inherits ZoomDataEventArgs

    ''' <summary>
    ''' Set only in the constructor and exposed through read-only properties, so these four values
    ''' stay fixed once the object exists.
    ''' </summary>
    Private m_Type As ZoomDataType
    Private m_Width As Integer
    Private m_Height As Integer
    Private m_Rotation As Integer

    ''' <summary>
    ''' Passes the identifier, pointer and length to the base class and stores the rest as given,
    ''' with no range or sign checks.
    ''' </summary>
    Public Sub New(ByVal uID As UInteger, ByVal p As IntPtr, ByVal dataLen As Integer, ByVal typ As ZoomDataType, ByVal w As Integer, ByVal h As Integer, ByVal r As Integer)
        MyBase.New(uID, p, dataLen)
        m_Type = typ
        m_Width = w
        m_Height = h
        m_Rotation = r
    End Sub

    Public ReadOnly Property Type() As ZoomDataType
        Get
            Return m_Type
        End Get
    End Property

    Public ReadOnly Property Width() As Integer
        Get
            Return m_Width
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Return m_Height
        End Get
    End Property

    ''' <summary>
    ''' Returned as passed in, so a constructor value of 450 comes back as 450, not 90.
    ''' </summary>
    Public ReadOnly Property Rotation() As Integer
        Get
            Return m_Rotation
        End Get
    End Property

End Class
