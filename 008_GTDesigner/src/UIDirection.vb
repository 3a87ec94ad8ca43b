' A designer-built control with nine buttons, one for each direction including center. Clicking a
' button sets Direction and then raises DirectionChanged. Setting Direction repaints the buttons:
' every button turns gray and the matching one turns dark green. Assigning Direction from code
' only repaints and raises no event, so listeners only hear about clicks. UIDirectionControlHost
' places a new instance inside a ribbon.
Imports GraphicsEngine

Public Class UIDirection
    Public Delegate Sub DirectionChangedEventHandler(ByVal sender As Object, ByVal e As EventArgs)
    Public Event DirectionChanged As DirectionChangedEventHandler

    Private m_Direction As GraphicsDirection

    Public Property Direction() As GraphicsDirection
        Get
            Return m_Direction
        End Get
        Set(ByVal value As GraphicsDirection)
            ' Re-assigning the current value skips the repaint, but the click handlers still raise
            ' DirectionChanged afterwards.
            If value = m_Direction Then Return

            m_Direction = value
            UpdateDirectionUI()
        End Set
    End Property

    Protected Sub OnDirectionChanged()
        RaiseEvent DirectionChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' A value outside the nine listed cases returns Nothing, which leaves every button gray.
    ''' </summary>
    Private Function GetButtonByDirection(ByVal d As GraphicsDirection) As Button
        Select Case d
            Case GraphicsDirection.Bottom
                Return cmdBottom
            Case GraphicsDirection.Top
                Return cmdTop
            Case GraphicsDirection.Left
                Return cmdLeft
            Case GraphicsDirection.TopLeft
                Return cmdTopLeft
            Case GraphicsDirection.TopRight
                Return cmdTopRight
            Case GraphicsDirection.Right
                Return cmdRight
            Case GraphicsDirection.BottomLeft
                Return cmdBottomLeft
            Case GraphicsDirection.BottomRight
                Return cmdBottomRight
            Case GraphicsDirection.Center
                Return cmdCenter
            Case Else
                Return Nothing
        End Select
    End Function

    Private Sub UpdateDirectionUI()
        ' Only buttons that are direct children are reset, because nested containers are not
        ' searched.
        For Each c As Control In Controls
            If TypeOf (c) Is Button Then
                c.ForeColor = Color.Gray
            End If
        Next

        Dim b As Button = GetButtonByDirection(m_Direction)
        If b IsNot Nothing Then
            b.ForeColor = Color.DarkGreen
        End If
    End Sub

    ''' <summary>
    ''' The property is set before the event fires, so handlers already read the new direction.
    ''' </summary>
    Private Sub cmdTopLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTopLeft.Click
        Direction = GraphicsDirection.TopLeft
        OnDirectionChanged()
    End Sub

    Private Sub cmdTop_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTop.Click
        Direction = GraphicsDirection.Top
        OnDirectionChanged()
    End Sub

    Private Sub cmdTopRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdTopRight.Click
        Direction = GraphicsDirection.TopRight
        OnDirectionChanged()
    End Sub

    Private Sub cmdLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdLeft.Click
        Direction = GraphicsDirection.Left
        OnDirectionChanged()
    End Sub

    Private Sub cmdRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdRight.Click
        Direction = GraphicsDirection.Right
        OnDirectionChanged()
    End Sub

    Private Sub cmdBottomLeft_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBottomLeft.Click
        Direction = GraphicsDirection.BottomLeft
        OnDirectionChanged()
    End Sub

    Private Sub cmdBottom_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBottom.Click
        Direction = GraphicsDirection.Bottom
        OnDirectionChanged()
    End Sub

    Private Sub cmdBottomRight_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdBottomRight.Click
        Direction = GraphicsDirection.BottomRight
        OnDirectionChanged()
    End Sub

    Private Sub cmdCenter_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdCenter.Click
        Direction = GraphicsDirection.Center
        OnDirectionChanged()
    End Sub

    ''' <summary>
    ''' UpdateDirectionUI is not called here, so the buttons keep their designer colors until
    ''' Direction gets a value different from its default.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

End Class
''' <summary>
''' Callers reach the hosted UIDirection through the host's Control property.
''' </summary>
Public Class UIDirectionControlHost
    Inherits C1.Win.C1Ribbon.RibbonControlHost

    Public Sub New()
        MyBase.New(New UIDirection)
    End Sub
End Class
