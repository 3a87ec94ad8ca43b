' Shows the data flags of the current selection as four ribbon check boxes and writes edits back
' to the selection. UpdateUI reads only the first selected object. It sets the three check states
' and the text-color check state, shows the text-color box only for text objects, and disables the
' whole tab when nothing usable is selected. The shared change handler rebuilds one flag value
' from all four boxes and assigns it to every selected object inside a single undo scope. The
' handler does nothing while Updating is true. UpdateUI brackets its check-box writes with
' BeginUpdate and EndUpdate from the base class.
Imports GraphicsEngine

Public Class UIDataManager
    Inherits UIManagerBase

    Dim m_DataTab As C1.Win.C1Ribbon.RibbonTab

    Private WithEvents m_Hidden As C1.Win.C1Ribbon.RibbonCheckBox, _
    m_NoEvents As C1.Win.C1Ribbon.RibbonCheckBox,
    m_Visible As C1.Win.C1Ribbon.RibbonCheckBox,
    m_TextColor As C1.Win.C1Ribbon.RibbonCheckBox

    Public Sub New(ByVal tData As C1.Win.C1Ribbon.RibbonTab, ByVal chkHidden As C1.Win.C1Ribbon.RibbonCheckBox, ByVal chkNoEvents As C1.Win.C1Ribbon.RibbonCheckBox, _
                   ByVal chkVisible As C1.Win.C1Ribbon.RibbonCheckBox, ByVal chkTextColor As C1.Win.C1Ribbon.RibbonCheckBox)
        m_DataTab = tData
        m_Hidden = chkHidden
        m_NoEvents = chkNoEvents
        m_Visible = chkVisible
        m_TextColor = chkTextColor

        ' UpdateUI dereferences every field, so all fields must be assigned before this call.
        UpdateUI()
    End Sub

    Protected Overrides Sub UpdateUI()
        BeginUpdate()

        Dim firstObject As GraphicsObject = GetFirstObject()
        ' An empty selection or a layer object disables the tab, and the check states keep their
        ' previous values.
        If firstObject IsNot Nothing AndAlso Not TypeOf (firstObject) Is LayerObject Then
            m_DataTab.Enabled = True

            ' Each flag is tested by masking, so DataFlags = Hidden Or Visible checks Hidden and
            ' Visible and unchecks NoEvents.
            If (firstObject.DataFlags And GraphicsDataFlags.Hidden) = GraphicsDataFlags.Hidden Then
                m_Hidden.Checked = True
            Else
                m_Hidden.Checked = False
            End If

            If (firstObject.DataFlags And GraphicsDataFlags.NoEvents) = GraphicsDataFlags.NoEvents Then
                m_NoEvents.Checked = True
            Else
                m_NoEvents.Checked = False
            End If

            If (firstObject.DataFlags And GraphicsDataFlags.Visible) = GraphicsDataFlags.Visible Then
                m_Visible.Checked = True
            Else
                m_Visible.Checked = False
            End If

            If TypeOf (firstObject) Is TextObjectBase Then
                m_TextColor.Visible = True
            Else
                m_TextColor.Visible = False
            End If

            ' The check state is still set for non-text objects, even though the box is hidden for
            ' them.
            If (firstObject.DataFlags And GraphicsDataFlags.TextColor) = GraphicsDataFlags.TextColor Then
                m_TextColor.Checked = True
            Else
                m_TextColor.Checked = False
            End If
        Else
            m_DataTab.Enabled = False
        End If

        EndUpdate()
    End Sub

    Private Sub m_Hidden_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_Hidden.CheckedChanged, m_NoEvents.CheckedChanged, m_Visible.CheckedChanged, m_TextColor.CheckedChanged
        If Updating Then Return

        Dim objects() As GraphicsObject = GetAllObjects()
        If objects IsNot Nothing Then
            ' The value comes from all four boxes, not only the one that changed. Assigning it
            ' replaces each object's whole DataFlags, so every selected object ends up with
            ' identical flags.
            Dim Flags As GraphicsDataFlags = GraphicsDataFlags.None
            If m_Hidden.Checked Then Flags = Flags Or GraphicsDataFlags.Hidden
            If m_NoEvents.Checked Then Flags = Flags Or GraphicsDataFlags.NoEvents
            If m_Visible.Checked Then Flags = Flags Or GraphicsDataFlags.Visible
            If m_TextColor.Checked Then Flags = Flags Or GraphicsDataFlags.TextColor

            ' The batch of assignments is recorded as one undo step named "Data".
            Using CreateUndoMulti("Data")
                For Each obj As GraphicsObject In objects
                    obj.DataFlags = Flags
                Next
            End Using
        End If
    End Sub

End Class
