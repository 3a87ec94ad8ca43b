''' <summary>
''' Hosts a plain combo box in a ribbon and switches its auto-complete off when constructed.
''' </summary>
Public Class UIComboControlHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost
    Public Sub New()
        MyBase.New(New Windows.Forms.ComboBox)
        DirectCast(Control, Windows.Forms.ComboBox).AutoCompleteMode = Windows.Forms.AutoCompleteMode.None
    End Sub
End Class
