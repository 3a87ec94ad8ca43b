''' <summary>
''' Groups edits to several objects into one undo step that lasts from construction to Dispose. The
''' constructor calls Begin on the undo stack. With xml set, it records each object at once as a
''' whole-object change. Otherwise it subscribes to each object's PropertyChanged, so every later
''' property change is recorded with its previous value. Dispose removes those handlers and calls
''' Commit(False), so callers make their edits between the two, typically inside a Using block.
''' </summary>
Public Class GraphicsEditorUndoMonitorMulti
    Implements IDisposable
    Private m_Undo As GraphicsEditorUndo
    Private m_Objects() As GraphicsObject

    Public Sub New(ByVal u As GraphicsEditorUndo, ByVal szDescription As String, ByVal o() As GraphicsObject, ByVal xml As Boolean)
        m_Undo = u
        u.Begin(szDescription)
        If xml Then
            For Each m As GraphicsObject In o
                u.Add(m, GraphicsEditorChangeType.ChangeObject)
            Next
        Else
            m_Objects = o
            For Each j As GraphicsObject In o
                AddHandler j.PropertyChanged, AddressOf m_Object_PropertyChanged
            Next
        End If
    End Sub

    Private Sub m_Object_PropertyChanged(ByVal sender As Object, ByVal e As GraphicsPropertyEventArgs)
        With e
            Dim srcProp As GraphicsProperty = Nothing
            Dim szSourceName As String = .GetSourceName(srcProp)
            Dim prop As GraphicsProperty = e.GetProperty()
            ' Changes with no source name or no property object are dropped rather than recorded.
            If Not String.IsNullOrEmpty(szSourceName) AndAlso Not prop Is Nothing Then
                Dim valuePrevious As Object = prop.PreviousValue
                m_Undo.Add(CType(sender, GraphicsObject), szSourceName, valuePrevious)
            End If
        End With
    End Sub

    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If m_Objects IsNot Nothing Then
                For Each obj As GraphicsObject In m_Objects
                    RemoveHandler obj.PropertyChanged, AddressOf m_Object_PropertyChanged
                Next
            End If
            m_Objects = Nothing
            ' The disposedValue check keeps a second Dispose from committing the same step twice.
            m_Undo.Commit(False)
        End If

        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
