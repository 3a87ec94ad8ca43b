''' <summary>
''' Gives a form's input lists and boxes the dark colors of the designer's theme.
''' </summary>
Public Class ThemeManager

    Public Shared ReadOnly BackColor As Color = Color.FromArgb(26, 60, 117)

    Public Shared Sub SetupForm(ByVal f As Form)
        SetupControls(f.Controls)
    End Sub

    Private Shared Sub SetupControls(ByVal controls As Control.ControlCollection)
        For Each c As Control In controls
            If TypeOf c Is TextBox OrElse TypeOf c Is ListBox OrElse TypeOf c Is ListView OrElse TypeOf c Is ComboBox Then
                c.BackColor = BackColor
                c.ForeColor = Color.White
            End If
            SetupControls(c.Controls)
        Next
    End Sub

End Class
