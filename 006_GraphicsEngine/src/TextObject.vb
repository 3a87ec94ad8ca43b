''' <summary>
''' Renders and edits a text block through a device-created GraphicsText that is rebuilt lazily:
''' property changes only flag a rebuild through ResetText, and the next OnRender builds a new
''' GraphicsText from ToProperties plus AutoSize, copies the old one into it and disposes the old
''' one. While Editing, input is shifted into local coordinates and forwarded to m_Text, whose
''' TextChanged event writes edits back to Text and whose measured size can overwrite Dimensions
''' under AutoSize.
''' </summary>
<GraphicsXMLAttribute("TextBlock", True)> _
Public Class TextObject
    Inherits TextObjectBase

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(AUTO_SIZE_PROPERTY, GraphicsAutoSize.Fixed)
    End Sub

    Public Const AUTO_SIZE_PROPERTY As String = "AutoSize"

    Private WithEvents m_Text As GraphicsText

    Protected Overrides Sub DisposeInternal()
        If m_Text IsNot Nothing Then
            m_Text.Dispose()
            m_Text = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Function InputSupport() As Boolean
        Return True
    End Function

    Public Overrides Sub MouseDown(p As GraphicsVector2)
        If Editing AndAlso m_Text IsNot Nothing Then
            ' Subtracting X and Y makes the point relative to the text's origin, where OnRender
            ' draws it.
            p.X -= X
            p.Y -= Y
            m_Text.MouseDown(p)
            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Public Overrides Sub MouseMove(p As GraphicsVector2)
        If Editing AndAlso m_Text IsNot Nothing Then
            p.X -= X
            p.Y -= Y
            m_Text.MouseMove(p)
            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Public Overrides Sub MouseUp()
        If m_Text IsNot Nothing Then
            m_Text.MouseUp()
        End If
    End Sub

    Public Overrides Sub BeginEdit(v As GraphicsVector2)
        MyBase.BeginEdit(v)
        ' Runs after the base BeginEdit; once Editing is set, ConfigureClock keeps a clock only
        ' for cursor blinking and FormatText leaves text unformatted, so SetText loads the raw
        ' Text into the editor.
        ConfigureClock(False)
        SetText(Text)
        If m_Text IsNot Nothing Then
            v.X -= X
            v.Y -= Y
            m_Text.BeginEdit(v)
        End If
        Invalidate(InvalidatedType.Render)
    End Sub

    Public Overrides Sub EndEdit()
        If m_Text IsNot Nothing Then
            m_Text.EndEdit()
        End If
        ' EndEditInternal is also reached from m_Text's EditingChanged event, so m_Text.EndEdit is
        ' called only on this path.
        EndEditInternal()
    End Sub

    Private Sub EndEditInternal()
        MyBase.EndEdit()
        ' Forces the next render to rebuild m_Text with formatted text instead of the edited raw
        ' string.
        ResetText()
        Invalidate(InvalidatedType.Render)
        ConfigureClock(False)
    End Sub

    Private Sub m_Text_EditingChanged(sender As Object, e As System.EventArgs) Handles m_Text.EditingChanged
        EndEditInternal()
    End Sub

    Public Overrides Sub KeyPress(key As Char)
        If Editing AndAlso m_Text IsNot Nothing Then
            m_Text.KeyPress(m_Composition.Device.GetUserInterface, key)
            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Public Overrides Sub CommandPress(a As GraphicsCommandKey)
        If Editing AndAlso m_Text IsNot Nothing Then
            m_Text.CommandPress(m_Composition.Device.GetUserInterface, a)
            Invalidate(InvalidatedType.Render)
        End If
    End Sub

    Public Property AutoSize As GraphicsAutoSize
        Get
            Return GetProperty(AUTO_SIZE_PROPERTY).Value
        End Get
        Set(value As GraphicsAutoSize)
            GetProperty(AUTO_SIZE_PROPERTY).Value = value
        End Set
    End Property

    Private m_TextChanged As Boolean = True
    Protected Overrides Sub OnRender(ctx As GraphicsContext)
        ' m_TextChanged starts True, so the first render creates m_Text; before that, SetText and
        ' the input handlers find Nothing and do nothing.
        If m_TextChanged Then
            m_TextChanged = False
            Dim b = ((((Dimensions))))
            Dim oldText As GraphicsText = m_Text
            m_Text = CreateText(Me)
            m_Text.Text = FormatText(Text)
            If oldText IsNot Nothing Then
                oldText.CopyTo(m_Text)
                oldText.Dispose()
            End If
            UpdateTextDimensions()
        End If
        ' Blink state set by the base clock handler is reapplied every render because m_Text may
        ' have just been replaced.
        m_Text.CursorBlink = m_CursorBlink
        ctx.Clear(Surface, ColorF.Transparent)
        ctx.BeginRender(Surface)
        ctx.DrawText(m_Text, 0, 0)
        ctx.EndRender()
    End Sub

    Protected Function CreateText(t As TextObjectBase) As GraphicsText
        Dim tp = ToProperties()
        tp.AutoSize = AutoSize
        Return m_Composition.Device.CreateText(tp)
    End Function

    ''' <summary>
    ''' Comparing with the formatted value skips measuring and invalidating when a clock tick
    ''' re-formats to the same string.
    ''' </summary>
    Protected Overrides Sub SetText(value As String)
        If m_Text IsNot Nothing Then
            value = FormatText(value)
            If value <> m_Text.Text Then
                m_Text.Text = value
                UpdateTextDimensions()
                Me.Invalidate(InvalidatedType.Render)
            End If
        End If
    End Sub

    Protected Overrides Sub OnPropertyChanged(e As GraphicsPropertyEventArgs)
        MyBase.OnPropertyChanged(e)
        If e.Property.Name = AUTO_SIZE_PROPERTY Then
            ResetText()
        End If
    End Sub

    Protected Overrides Sub ResetText()
        m_TextChanged = True
        Invalidate(InvalidatedType.Render)
    End Sub

    Private Sub m_Text_TextChanged(sender As Object, e As System.EventArgs) Handles m_Text.TextChanged
        GetProperty(TEXT_PROPERTY).SetValue(m_Text.Text, Nothing, False)
        UpdateTextDimensions()
    End Sub

    ''' <summary>
    ''' Uses the AutoSize stored in m_Text when it was built. Example in Width mode: Dimensions
    ''' (200, 50, 0) and measured text (120, 40) give (120, 50, 0), keeping Z and the other axis.
    ''' Equal sizes are skipped, since a Dimensions change reaching OnPropertyChanged schedules
    ''' another rebuild through ResetText.
    ''' </summary>
    Private Sub UpdateTextDimensions()
        If m_Text.Properties.AutoSize = GraphicsAutoSize.Width Or _
               m_Text.Properties.AutoSize = GraphicsAutoSize.Height Or _
               m_Text.Properties.AutoSize = GraphicsAutoSize.WidthAndHeight Then
            Dim D = Dimensions
            Dim TD = m_Text.GetDimensions
            If m_Text.Properties.AutoSize = GraphicsAutoSize.Width Then
                If TD.X <> D.X Then
                    Dimensions = New GraphicsVector(TD.X, D.Y, D.Z)
                End If
            ElseIf m_Text.Properties.AutoSize = GraphicsAutoSize.Height Then
                If TD.Y <> D.Y Then
                    Dimensions = New GraphicsVector(D.X, TD.Y, D.Z)
                End If
            ElseIf m_Text.Properties.AutoSize = GraphicsAutoSize.WidthAndHeight Then
                If TD.X <> D.X Or TD.Y <> D.Y Then
                    Dimensions = New GraphicsVector(TD.X, TD.Y, D.Z)
                End If
            End If
        End If
    End Sub
End Class
