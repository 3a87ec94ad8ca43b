''' <summary>
'''
''' Use a new host item to provide good Binding support.  
''' Also see UITrackTextBar
''' </summary>
Public Class UINumbericBoxControlHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost
    ''' <summary>
    ''' Hosts a C1NumericEdit so a ribbon can show a numeric input box.
    ''' </summary>
    Public Sub New()
        MyBase.New(New C1.Win.C1Input.C1NumericEdit())
    End Sub
End Class
