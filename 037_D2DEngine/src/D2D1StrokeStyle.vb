''' <summary>
''' Owns a stroke style COM object and releases it on dispose.
''' </summary>
Public Class D2D1StrokeStyle
    Inherits GraphicsEngine.GraphicsStrokeStyleResource

#Region "Variables"
    Private m_StrokeStyle As ID2D1StrokeStyle
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Stores the given stroke style as passed; Nothing is allowed and leaves nothing to release.
    ''' </summary>
    Public Sub New(ByVal d As ID2D1StrokeStyle)
        m_StrokeStyle = d
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property StrokeStyle As ID2D1StrokeStyle
        Get
            Return m_StrokeStyle
        End Get
    End Property
#End Region

#Region "Methods"
    Protected Overrides Sub DisposeInternal()
        If m_StrokeStyle IsNot Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_StrokeStyle)
            ' Clearing the field makes a repeated dispose skip the release, and StrokeStyle
            ' returns Nothing from then on.
            m_StrokeStyle = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
#End Region
End Class
