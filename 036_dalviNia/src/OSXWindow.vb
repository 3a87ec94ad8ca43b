''' <summary>
''' A desktop window identified by its Core Graphics window number. GetRectangle searches the
''' current window list on every call. It returns an empty Rectangle when the ID is zero, the window
''' is not found, or its bounds have no area.
''' </summary>
Public Class OSXWindow
    Inherits DesktopWindow

    Public Overrides Function GetRectangle() As Rectangle
        If m_UniqueID <> 0 Then
            Dim windows() As CG.CGWindow = CG.GetWindowList(CG.CGWindowSelectors.Number Or CG.CGWindowSelectors.Bounds)
            For Each w In windows
                If w.ID = m_UniqueID Then
                    If w.Bounds.Width > 0 AndAlso w.Bounds.Height > 0 Then
                        Return New Rectangle(w.Bounds.X, w.Bounds.Y, w.Bounds.Width, w.Bounds.Height)
                    End If
                    Exit For
                End If
            Next
        End If
        Return Nothing
    End Function

    Public Sub New(id As Int64, name As String)
        MyBase.New(id, name)
    End Sub

End Class
