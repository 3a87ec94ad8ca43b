' Subclasses the standard checked list box without adding or overriding any members.
Imports System.Windows.Forms

Public Class UICheckedListBox
    Inherits CheckedListBox

End Class
