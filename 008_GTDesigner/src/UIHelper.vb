Imports GraphicsEngine

''' <summary>
''' Small shared helpers of the designer's forms: messages, enum combos and ribbon lookups.
''' </summary>
Public Class UIHelper

    Public Shared Property Title As String = "GT Designer"

    Public Shared Sub ShowError(ex As Exception, source As String)
        GraphicsLogging.WriteError(ex, source)
        Windows.Forms.MessageBox.Show(ex.Message, Title & " - " & source, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Shared Function MessageBox(text As String, style As MsgBoxStyle) As MsgBoxResult
        Return MsgBox(text, style, Title)
    End Function

    Public Shared Function IsCtrlKey() As Boolean
        Return (Control.ModifierKeys And Keys.Control) = Keys.Control
    End Function

    Public Shared Function IsShiftKey() As Boolean
        Return (Control.ModifierKeys And Keys.Shift) = Keys.Shift
    End Function

    ''' <summary>
    ''' Fills a combo box (WinForms or ribbon) with the names of value's enum type, one per value,
    ''' and shows value, or defaultValue when value has no name.
    ''' </summary>
    Public Shared Sub FillComboFromEnum(cbo As Object, value As [Enum], defaultValue As [Enum])
        Dim t As Type = value.GetType()
        cbo.Items.Clear()
        Dim seen As New List(Of Long)
        For Each v As [Enum] In [Enum].GetValues(t)
            If Not seen.Contains(Convert.ToInt64(v)) Then
                seen.Add(Convert.ToInt64(v))
                cbo.Items.Add(v.ToString())
            End If
        Next
        If [Enum].IsDefined(t, value) Then
            cbo.Text = value.ToString()
        Else
            cbo.Text = [Enum].ToObject(t, defaultValue).ToString()
        End If
    End Sub

    ''' <summary>
    ''' The enum value named by the combo's text; value itself when the text names none.
    ''' </summary>
    Public Shared Function GetEnumFromCombo(Of T)(cbo As Object, value As T) As T
        Dim s As String = cbo.Text
        If Not String.IsNullOrEmpty(s) AndAlso [Enum].IsDefined(GetType(T), s) Then Return [Enum].Parse(GetType(T), s)
        Return value
    End Function

    Public Shared Sub FillFontWeights(cbo As C1.Win.C1Ribbon.RibbonComboBox, w As GraphicsFontWeight)
        If cbo.Items.Count = 0 Then
            FillComboFromEnum(cbo, w, w)
        Else
            cbo.Text = w.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search of an accessible tree for a child of that name.
    ''' </summary>
    Public Shared Function FindAccessibleObject(a As AccessibleObject, name As String) As AccessibleObject
        For i As Integer = 0 To a.GetChildCount() - 1
            Dim c As AccessibleObject = a.GetChild(i)
            If c Is Nothing Then Continue For
            If c.Name = name Then Return c
            Dim r As AccessibleObject = FindAccessibleObject(c, name)
            If r IsNot Nothing Then Return r
        Next
        Return Nothing
    End Function

End Class

''' <summary>
''' Runs the PSD import program on a file and returns the path of the .gtzip it writes.
''' </summary>
Public Class PSDImport

    Public Shared Function Import(path As String) As String
        Dim exe As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PSDImport.exe")
        Dim info As New ProcessStartInfo(exe, """" & path & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True, .CreateNoWindow = True, .StandardOutputEncoding = Text.Encoding.UTF8}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd().Trim()
            Dim err As String = p.StandardError.ReadToEnd().Trim()
            p.WaitForExit()
            If err.Length > 0 Then Throw New Exception(err)
            Return output
        End Using
    End Function

End Class
