' Handles ribbon commands on the main form: toggling alignment lock, showing an animation report
' for the current composition, and resizing the open document to a chosen format. Resizing
' round-trips the composition through its XML document form on a temporary device, then replaces
' the form's instance with one built from the result.
Imports System.ComponentModel
Imports GraphicsEngine
Imports GraphicsUI
Imports System.Drawing.Printing
Imports C1.Win.C1Ribbon

Partial Public Class frmmain
  Inherits System.Windows.Forms.Form

#Region "Private Members"

  'Required by the Windows Form Designer

#End Region

#Region "Animation Report"

  ''' <summary>
  ''' The ribbon toggle's pressed state is copied into the shared GraphicsEditor setting each time
  ''' it changes.
  ''' </summary>
  Private Sub cmdAlignLock_PressedChanged(sender As Object, e As EventArgs) Handles cmdAlignLock.PressedChanged
    GraphicsEditor.AlignLock = Me.cmdAlignLock.Pressed
  End Sub

  Private Sub cmdAnimationReport_Click(sender As Object, e As EventArgs) Handles cmdAnimationReport.Click
    Using frm As New frmAnimationView
      frm.Fill(Me.m_Instance.Composition)
      frm.ShowDialog()
    End Using
  End Sub

#End Region

#Region "Resize"

  Private Sub cmdResize_Click(sender As Object, e As EventArgs) Handles cmdResize.Click
    Dim format As GraphicsFormat
    Try
      ' If PromptSave returns False, the resize is abandoned before any dialog or change.
      If PromptSave() = False Then
        Return
      End If

      Using frm As New frmNewDocument
        frm.Text = "Resize"

        If frm.ShowDialog() = DialogResult.OK Then
          format = UIHelper.GetEnumFromCombo(frm.cboFormat, format)
          Dim size As GraphicsSize = GraphicsHelper.GetSizeFromFormat(format)

          ' The live composition is only serialized here; the resize happens on a separate copy
          ' built on a throwaway device, so the current instance is untouched until
          ' UpdateInstance.
          Dim doc As GraphicsDocumentXML = Me.m_Instance.Composition.ToDocument

          Using factory As New DummyFactory

            Using comp1 As GraphicsComposition = New GraphicsComposition(factory.Device, doc)
              comp1.Resize(size)
              doc = comp1.ToDocument()
            End Using

          End Using

          ' Clearing the filename detaches the resized document from the file it was loaded from.
          Me.m_Filename = Nothing
          Me.UpdateInstance(GTMain.Factory.CreateInstance(doc))

        End If
      End Using
    Catch ex As Exception
      UIHelper.ShowError(ex, "Resize")
    End Try
  End Sub

#End Region

#Region "Dispose"

  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(disposing As Boolean)
    Try
      ' Components are released only on an explicit dispose; the Finally makes sure the base
      ' Dispose still runs if that throws.
      If (disposing AndAlso (Not (Me.components) Is Nothing)) Then
        Me.components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

#End Region

End Class
