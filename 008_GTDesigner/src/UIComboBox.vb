' Subclasses the standard combo box without adding or overriding any members.
Imports System.Windows.Forms

Public Class UIComboBox
    Inherits ComboBox

End Class
