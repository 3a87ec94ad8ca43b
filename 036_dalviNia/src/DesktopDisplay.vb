''' <summary>
''' Base for a capturable display identified by a zero-based index. Subclasses supply its rectangle;
''' by default the name is one-based (index 0 gives "Display1") and the ID is the index.
''' </summary>
Public MustInherit Class DesktopDisplay

    Private m_Index As Integer


    Public MustOverride Function GetRectangle() As Rectangle

    Public Sub New(ByVal displayIndex As Integer)
        m_Index = displayIndex
    End Sub

    Public ReadOnly Property Index As Integer
        Get
            Return m_Index
        End Get
    End Property

    Public Overridable ReadOnly Property Name As String
        Get
            Return "Display" & (m_Index + 1).ToString
        End Get
    End Property

    Public Overridable ReadOnly Property UniqueID As Int64
        Get
            Return m_Index
        End Get
    End Property

End Class
