''' <summary>
''' A desktop display identified by its Core Graphics display ID. Its rectangle is read from the
''' current display bounds on every call.
''' </summary>
Public Class OSXDisplay
    Inherits DesktopDisplay

    Private m_DisplayID As UInt32

    Public Overrides Function GetRectangle() As Rectangle
        Dim r As CGRect = CG.CGDisplayBounds(m_DisplayID)
        Return New Rectangle(r.X, r.Y, r.Width, r.Height)
    End Function

    Public Sub New(displayIndex As Integer, displayID As UInt32)
        MyBase.New(displayIndex)
        m_DisplayID = displayID
    End Sub

#Region "Properties"

    Public ReadOnly Property DisplayID As UInt32
        Get
            Return m_DisplayID
        End Get
    End Property

#End Region

End Class
