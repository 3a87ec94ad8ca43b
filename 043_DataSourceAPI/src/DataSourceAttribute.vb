' Attribute holding a display name and a flag for whether the source takes a URL filename, both
' fixed at construction; Type is the only value that can be set afterwards, and it starts as
' Nothing.
Option Strict On

Public Class DataSourceAttribute
    Inherits Attribute

    Private m_FriendlyName As String
    Private m_URLFilename As Boolean
    Private m_Type As Type
    Public ReadOnly Property FriendlyName() As String
        Get
            Return m_FriendlyName
        End Get
    End Property
    Public ReadOnly Property IsURLFilename() As Boolean
        Get
            Return m_URLFilename
        End Get
    End Property
    Public Sub New(ByVal szFriendlyName As String, ByVal bIsURLFilename As Boolean)
        m_FriendlyName = szFriendlyName
        m_URLFilename = bIsURLFilename
    End Sub
    Property Type() As Type
        Get
            Return m_Type
        End Get
        Set(ByVal Value As Type)
            m_Type = Value
        End Set
    End Property
End Class
