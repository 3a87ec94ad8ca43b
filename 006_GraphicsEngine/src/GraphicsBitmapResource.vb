''' <summary>
''' Holds a bitmap's size and source string plus Friend-visible raw SourceData bytes. Rename
''' replaces only the source string, leaving size and data as they are, and disposal drops the byte
''' array reference before base disposal runs.
''' </summary>
Public Class GraphicsBitmapResource
    Inherits GraphicsResource
    Protected m_Size As GraphicsSize
    Private m_Source As String
    Friend SourceData As Byte()
    Public Sub New(ByVal sz As GraphicsSize, ByVal src As String)
        m_Size = sz
        m_Source = src
    End Sub
    Public ReadOnly Property Size() As GraphicsSize
        Get
            Return m_Size
        End Get
    End Property
    Public ReadOnly Property Source() As String
        Get
            Return m_Source
        End Get
    End Property
    Sub Rename(ByVal newSource As String)
        m_Source = newSource
    End Sub

    Protected Overrides Sub DisposeInternal()
        SourceData = Nothing
        MyBase.DisposeInternal()
    End Sub
End Class
