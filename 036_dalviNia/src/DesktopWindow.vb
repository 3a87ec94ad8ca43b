''' <summary>
''' Base for a capturable window, keyed by a 64-bit UniqueID that the capture server uses to match
''' windows between polls; subclasses report its current rectangle.
''' </summary>
Public MustInherit Class DesktopWindow

    Protected m_UniqueID As Int64
    Private m_Name As String

    Public MustOverride Function GetRectangle() As Rectangle

    Public Sub New(ByVal id As Int64, ByVal name As String)
        m_UniqueID = id
        m_Name = name
    End Sub

    Public ReadOnly Property UniqueID As Int64
        Get
            Return m_UniqueID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return m_Name
        End Get
    End Property

End Class
