''' <summary>
''' Offers macOS displays and windows as capture sources and creates an OSXCapture for a chosen
''' display. Displays are enumerated once in the constructor. GetWindows queries the window list on
''' every call and gives each entry a unique display name.
''' </summary>
Public Class OSXCaptureProvider
    Inherits DesktopProviderBase

    Private m_Displays As List(Of DesktopDisplay) = New List(Of DesktopDisplay)

    ''' <summary>
    ''' OSXCapture casts the display to OSXDisplay, so it must come from GetDisplays.
    ''' </summary>
    Public Overrides Function Create(d As DesktopDisplay, s As DesktopSettingsBase) As DesktopCaptureBase
        Return New OSXCapture(d, s)
    End Function

    Public Overrides Function GetDisplays() As DesktopDisplay()
        Return m_Displays.ToArray
    End Function

    Public Overrides Function GetWindows() As DesktopWindow()
        Dim ds As New List(Of DesktopWindow)
        Dim ns As New List(Of String)
        Dim arr() As CG.CGWindow = CG.GetWindowList(CG.CGWindowSelectors.All)
        For Each w As CG.CGWindow In arr
            If w.ID <> 0 Then
                ' Windows owned by these system processes are never listed.
                If (String.Equals(w.OwnerName, "SystemUIServer")) Or (String.Equals(w.OwnerName, "Dock")) Or (String.Equals(w.OwnerName, "Window Server")) Or (String.Equals(w.OwnerName, "Notification Center")) Or (String.Equals(w.OwnerName, "Finder")) Or (String.Equals(w.OwnerName, "Spotlight")) Then
                    'skip
                ElseIf (w.Bounds.Width > 40) Or (w.Bounds.Height > 24) Then
                    ' Either dimension is enough, e.g. 30x100 is kept. Repeated owner names get a
                    ' counter: a second "Safari" becomes "Safari 2", a third "Safari 3".
                    Dim name As String = w.OwnerName
                    Dim index As Integer = 1
                    Do While ns.Contains(name)
                        index += 1
                        name = w.OwnerName & " " & index
                    Loop
                    Dim x As New OSXWindow(Convert.ToInt64(w.ID), name)
                    ds.Add(x)
                    ns.Add(name)
                End If
            End If
        Next
        Return ds.ToArray
    End Function

    Public Sub New()
        Dim displayArrayCount As UInt32

        ' Eight slots, so at most eight active displays are listed, indexed by their position in
        ' the returned list.
        Dim displayArray(7) As UInt32
        displayArrayCount = 0
        If CG.CGGetActiveDisplayList(displayArray.Length, displayArray, displayArrayCount) = 0 Then
            For i As Integer = 0 To displayArrayCount - 1
                Dim x As New OSXDisplay(i, displayArray(i))
                m_Displays.Add(x)
            Next
        End If
    End Sub

End Class
