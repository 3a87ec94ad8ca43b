' GraphicsEditorUndo
' This class represents a history of changes that can be rolled back (undo operation)
'#######################################################################################################################################################

Public Class GraphicsEditorUndo

    ''' <summary>
    ''' Pending change set. It is Nothing when no Begin is open, for example after a Commit.
    ''' </summary>
    Private m_Change As GraphicsEditorChangeSet
    ''' <summary>
    ''' Committed change sets, oldest first. Undo takes them from the end.
    ''' </summary>
    Private m_UndoList As New List(Of GraphicsEditorChangeSet)
    ''' <summary>
    ''' A second history that receives undone sets. Begin clears it, and it is created on the first
    ''' undo.
    ''' </summary>
    Private m_Redo As GraphicsEditorUndo
    Private m_UI As GraphicsUserInterface
    ''' <summary>
    ''' Number of sets committed since the last Checkpoint call. Undo does not lower it.
    ''' </summary>
    Private m_CheckpointCount As Integer = 0

    Sub New(ByVal u As GraphicsUserInterface)
        m_UI = u
    End Sub

    ' Pending
    ' Return the current pending changes
    '###########################################################################################################################

    Public ReadOnly Property Pending As GraphicsEditorChangeSet
        Get
            Return m_Change
        End Get
    End Property

    ' Begin
    ' Begin a new checkpoint
    '######################################################################################################################

    Public Overloads Sub Begin(ByVal szDescription As String)
        ' Starting a new change discards the redo history. Any uncommitted pending set is replaced
        ' and lost.
        BeginInternal(szDescription, True)
    End Sub


    Protected Sub BeginInternal(ByVal szDescription As String, clearRedo As Boolean)
        ' While sets are replayed into a history, clearRedo is False so that history's own redo
        ' chain survives.
        If clearRedo Then
            m_Redo = Nothing
        End If
        m_Change = New GraphicsEditorChangeSet(szDescription)
    End Sub

    ' Add
    ' Add a change to the current pending change
    '#########################################################################################################################


    Public Overloads Sub Add(ByVal o As GraphicsObject, ByVal p As String)

        ' Add does nothing when no Begin is pending.
        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, p))
        End If
    End Sub

    Public Overloads Sub Add(ByVal o As GraphicsObject, ByVal p As String, ByVal value As Object)

        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, p, value))
        End If
    End Sub

    Public Overloads Sub Add(ByVal o As GraphicsObject, ByVal t As GraphicsEditorChangeType)

        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeObject(o, t, Nothing))
        End If
    End Sub

    Public Overloads Sub Add(ByVal c As GraphicsComposition, ByVal objectName As String, ByVal et As GraphicsEventItem, index As Integer, st As GraphicsEditorChangeStoryboardType)

        If m_Change IsNot Nothing Then
            m_Change.Add(New GraphicsEditorChangeStoryboard(c, objectName, et, index, st))
        End If

    End Sub


    ' Commit 
    ' Commit the current pending change
    '######################################################################################################################

    Public Sub Commit(Optional ByVal forceChange As Boolean = False)

        If m_Change IsNot Nothing Then

            ' Sets with no changes are dropped unless forced. The pending set is cleared either
            ' way.
            If m_Change.HasChanged() Or forceChange Then
                m_UndoList.Add(m_Change)
                m_CheckpointCount += 1
            End If

            m_Change = Nothing

            ' Update UI
            m_UI.OnUndoUpdated()
        End If

    End Sub

    ' Cancel
    ' Drop the current pending change without recording it
    '######################################################################################################################

    Public Sub Cancel()
        m_Change = Nothing
    End Sub

    ' Checkpoint
    ' Set the checkpoint to zero 
    '###########################################################################################################################

    Public Sub Checkpoint()
        m_CheckpointCount = 0
    End Sub

    ' CheckpointCount
    ' Get the checkpoint count
    '#########################################################################################################################

    Public ReadOnly Property CheckpointCount As Integer
        Get
            Return m_CheckpointCount
        End Get
    End Property

    ' GetItems
    ' Get the list of undo items
    '#######################################################################################################################

    Public Function GetItems() As GraphicsEditorChangeSet()
        Return m_UndoList.ToArray()
    End Function


    ' Undo
    ' Rollback the last change
    '######################################################################################################################

    Public Overloads Sub Undo()

        If m_Redo Is Nothing Then
            m_Redo = New GraphicsEditorUndo(m_UI)
        End If

        UndoInternal(m_Redo)
    End Sub

    Protected Overloads Sub UndoInternal(ByVal r As GraphicsEditorUndo)
        Dim s As GraphicsEditorChangeSet

        ' Rollback last change
        If m_UndoList.Count > 0 Then
            s = m_UndoList(m_UndoList.Count - 1)
            UndoInternal(s, r)
        End If
    End Sub

    ''' <summary>
    ''' Undoes s and every newer set, newest first. If s is not in the list, nothing is undone but
    ''' OnUndoApplied still fires. EndObjectsUpdating runs in Finally, so it is paired with Begin
    ''' even if Apply throws.
    ''' </summary>
    Protected Overloads Sub UndoInternal(ByVal s As GraphicsEditorChangeSet, ByVal r As GraphicsEditorUndo)


        ' Does this change set exist?
        If m_UndoList.Contains(s) Then

            ' Stop all timers
            m_UI.BeginObjectsUpdating()

            ' Iterate backwards, undoing changes as we go
            Try

                For a As Integer = m_UndoList.Count - 1 To 0 Step -1
                    Dim cs As GraphicsEditorChangeSet = m_UndoList(a)

                    ' Create a description
                    r.BeginInternal(cs.Description, False)

                    ' Undo
                    cs.Apply(r)

                    ' Each undone set is replayed into r as a set of its own. If Apply records
                    ' nothing, the set is removed from this list with no matching entry in r.
                    r.Commit(False)

                    ' Remove from list
                    m_UndoList.RemoveAt(a)

                    ' Is this the change set we were looking for?
                    If ReferenceEquals(cs, s) Then Exit For
                Next


            Finally

                ' Start timers again
                m_UI.EndObjectsUpdating()
            End Try

        End If


        ' Update UI
        m_UI.OnUndoApplied()
    End Sub

    Public Overloads Sub Undo(ByVal s As GraphicsEditorChangeSet)

        If m_Redo Is Nothing Then
            m_Redo = New GraphicsEditorUndo(m_UI)
        End If

        UndoInternal(s, m_Redo)

    End Sub

    ' Redo 
    ' Redo the last change
    '###################################################################################################################

    Public Overloads Sub Redo()
        If m_Redo IsNot Nothing Then
            ' Redo undoes from the redo history back into this one. BeginInternal(False) keeps
            ' that history, and this history's checkpoint count rises.
            m_Redo.UndoInternal(Me)
        End If
    End Sub

    Public Overloads Sub Redo(ByVal s As GraphicsEditorChangeSet)
        If m_Redo IsNot Nothing Then
            m_Redo.UndoInternal(s, Me)
        End If
    End Sub


    ' CanRedo
    ' Return TRUE if a redo event is available
    '#####################################################################################################################

    Public Function CanRedo() As Boolean
        If m_Redo IsNot Nothing AndAlso m_Redo.CanUndo Then
            Return True
        Else
            Return False
        End If
    End Function

    ' CanUndo
    ' Return TRUE if an undo operation is available
    '#######################################################################################################################

    Public Function CanUndo() As Boolean
        If m_UndoList.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Function GetRedo() As GraphicsEditorUndo
        Return m_Redo
    End Function

End Class

' GraphicsEditorUndoMonitor
' Monitor's change events for the specified object and store them in the undo list
'########################################################################################################################

Public Class GraphicsEditorUndoMonitor
    Implements IDisposable

    Private m_Undo As GraphicsEditorUndo
    Private WithEvents m_Object As GraphicsObject

    ''' <summary>
    ''' Opens an undo step on creation and commits it on Dispose. In xml mode the whole object is
    ''' recorded once, and m_Object stays Nothing, so no property events are handled.
    ''' </summary>
    Sub New(ByVal u As GraphicsEditorUndo, ByVal szDescription As String, ByVal o As GraphicsObject, ByVal xml As Boolean)


        ' Store the undo list where we record changes
        m_Undo = u


        ' Start an undo event
        u.Begin(szDescription)


        ' Xml?
        If xml Then

            ' yes, record the entire state of the object
            u.Add(o, GraphicsEditorChangeType.ChangeObject)

        Else

            ' No, record individual property changes of the object

            ' Store the object we are changing
            m_Object = o

        End If

    End Sub

    Private Sub m_Object_PropertyChanged(sender As Object, e As GraphicsPropertyEventArgs) Handles m_Object.PropertyChanged
        Dim sz As String
        Dim p As GraphicsProperty

        sz = e.GetSourceName(Nothing)
        p = e.GetProperty()

        If Not String.IsNullOrEmpty(sz) AndAlso p IsNot Nothing Then
            ' Each property change records the value from before the change. A property changed
            ' several times adds one entry per change.
            m_Undo.Add(m_Object, sz, p.PreviousValue)
        End If
    End Sub


    ' IDisposable Support
    Private disposedValue As Boolean ' To detect redundant calls

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Setting m_Object to Nothing detaches the WithEvents handler before the commit. The
        ' commit is not forced, so a monitor that saw no changes adds no set.
        If Not disposedValue Then
            ' Stop monitoring updates
            m_Object = Nothing

            ' Done monitoring changes, commit to undo list
            m_Undo.Commit()

        End If
        ' Later calls to Dispose do nothing.
        disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub

End Class
