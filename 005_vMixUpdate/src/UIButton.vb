''' <summary>
''' Flat-styled Windows Forms button that paints its own text, optionally split into a main line on
''' top and a smaller second line below, and derives its border and hover colours from its back
''' colour. Every back colour change goes through SetColor, which stores a brightened border colour
''' and the mouse-over and mouse-down colours. OnPaint lets the base button draw the background
''' while Text reads as empty, draws the border, then renders the text itself with GDI+ or GDI
''' depending on UseCompatibleTextRendering. The wrapper classes at the end hold only a reference to
''' the button and forward reads and writes to it, so each new wrapper sees the button's current
''' state.
''' </summary>
Public Class UIButton
    Inherits System.Windows.Forms.Button

    ''' <summary>
    ''' Set only around the base OnPaint call, so the Text getter returns an empty string and the
    ''' base button draws no text of its own.
    ''' </summary>
    Private m_Painting As Boolean = False
    ''' <summary>
    ''' Brightening factor used by SetColor; the field initializer runs before the constructor body,
    ''' so the first SetColor call already uses 1.5, and a later change only takes effect on the
    ''' next SetColor.
    ''' </summary>
    Protected m_Multiplier As Single = 1.5

    Protected m_BorderColor As Color
    ''' <summary>
    ''' Second, smaller line of text; when Nothing or empty, the button draws Text over the whole
    ''' client area instead.
    ''' </summary>
    Private m_ExtraText As String

    Public Sub New()
        MyBase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        MyBase.ForeColor = Color.White
        ' A zero border size removes the framework's flat border, since DrawBorderAndBackground
        ' draws its own one-pixel border in m_BorderColor.
        Me.FlatAppearance.BorderSize = 0

        SetColor(Color.FromArgb(64, 75, 86))
    End Sub

    ''' <summary>
    ''' Central colour setter used by the constructor and by BackColor: for the default (64, 75, 86)
    ''' and factor 1.5, all three derived colours become (96, 112, 129), because 112.5 is converted
    ''' to Integer with banker's rounding.
    ''' </summary>
    Protected Overridable Sub SetColor(ByVal c As Color)
        MyBase.BackColor = c

        m_BorderColor = UIFramework.Brighten(c, m_Multiplier)

        Me.FlatAppearance.MouseOverBackColor = UIFramework.Brighten(c, m_Multiplier)
        Me.FlatAppearance.MouseDownBackColor = UIFramework.Brighten(c, m_Multiplier)

    End Sub

    ''' <summary>
    ''' Shadowed with an empty setter, so assignments through UIButton are ignored and the Flat
    ''' style set in the constructor, which the FlatAppearance colours need, stays in place.
    ''' </summary>
    Public Shadows Property FlatStyle() As System.Windows.Forms.FlatStyle
        Get
            Return MyBase.FlatStyle
        End Get
        Set(ByVal Value As System.Windows.Forms.FlatStyle)

        End Set
    End Property

    ''' <summary>
    ''' Routing writes through SetColor keeps the border and hover colours in step with every back
    ''' colour change.
    ''' </summary>
    Public Overrides Property BackColor() As Color
        Get
            Return MyBase.BackColor
        End Get
        Set(ByVal value As Color)
            SetColor(value)
        End Set
    End Property

    Public Overrides Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
        End Set
    End Property

    Public Property PaletteMode() As Integer
        Get
            Return 0
        End Get
        Set(ByVal Value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Each read builds a new wrapper around this button; the wrapper keeps no copy of any value.
    ''' </summary>
    Public ReadOnly Property Values() As UIButtonValues
        Get
            Return New UIButtonValues(Me)
        End Get
    End Property

    Public ReadOnly Property StateCommon() As UIButtonState
        Get
            Return New UIButtonState(Me)
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)

        DrawBorderAndBackground(pevent)


        ' With extra text, the client area is split into two halves: the main text goes in the top
        ' half and ExtraText in a fixed 8.25-point sans-serif font in the bottom half, both using
        ' the button's TextAlign.
        If (String.IsNullOrEmpty(m_ExtraText) = False) Then
            Dim c As Rectangle = Me.ClientRectangle
            ' Dividing with / gives a Double that is rounded back on assignment; for example,
            ' height 41 gives 20.5, rounded to 20, so the second half starts at Y 20 and the last
            ' pixel row is not covered.
            c.Height = c.Height / 2

            DrawText(pevent.Graphics, c)

            c.Y = c.Y + c.Height

            Using f As Font = New Font(System.Drawing.FontFamily.GenericSansSerif, 8.25F, FontStyle.Regular)
                DrawText(pevent.Graphics, c, f, m_ExtraText, True, Me.TextAlign)
            End Using
        Else

            DrawText(pevent.Graphics, Me.ClientRectangle)
        End If
    End Sub

    ''' <summary>
    ''' Order matters: m_Painting must be True during the base paint so that call sees an empty
    ''' Text, and the border is drawn afterwards so the base background does not cover it.
    ''' </summary>
    Protected Sub DrawBorderAndBackground(ByVal pevent As System.Windows.Forms.PaintEventArgs)

        m_Painting = True
        MyBase.OnPaint(pevent)
        m_Painting = False

        Using borderpen As Pen = New Pen(m_BorderColor)
            Dim c As Rectangle = Me.ClientRectangle
            ' Shrinking by one pixel keeps the right and bottom edges inside the client area,
            ' because DrawRectangle with a one-pixel pen covers x through x plus width.
            c.Width = c.Width - 1
            c.Height = c.Height - 1
            pevent.Graphics.DrawRectangle(borderpen, c)
        End Using
    End Sub

    ''' <summary>
    ''' Overridable entry point for the main text; subclasses can change what is drawn, while the
    ''' overload below does the actual rendering.
    ''' </summary>
    Protected Overridable Sub DrawText(ByVal g As Graphics, ByVal c As Rectangle)
        Me.DrawText(g, c, Me.Font, Me.Text, True, Me.TextAlign)
    End Sub

    ''' <summary>
    ''' Maps the nine ContentAlignment values onto a horizontal and a vertical choice; for example,
    ''' BottomRight becomes Far/Far for DrawString, or the Right and Bottom flags for TextRenderer.
    ''' </summary>
    Protected Sub DrawText(ByVal g As Graphics, ByVal c As Rectangle, ByVal f As Font, ByVal value As String, ByVal clearType As Boolean, ByVal align As System.Drawing.ContentAlignment)
        If clearType Then
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.ClearTypeGridFit
        Else
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.SingleBitPerPixelGridFit
        End If

        'If we setup useCompatibleTextRendering of button to false
        'Then we must use textRenderer.
        'If we setup use CompatibleTextRendering of button to true
        'Then we must use textGraphics
        If MyBase.UseCompatibleTextRendering Then
            Using sf As New StringFormat, br As New SolidBrush(Me.ForeColor)
                Select Case align
                    Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                        sf.Alignment = StringAlignment.Center
                    Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                        sf.Alignment = StringAlignment.Near
                    Case Else
                        sf.Alignment = StringAlignment.Far
                End Select

                Select Case align
                    Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                        sf.LineAlignment = StringAlignment.Center
                    Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
                        sf.LineAlignment = StringAlignment.Far
                    Case Else
                        sf.LineAlignment = StringAlignment.Near
                End Select

                sf.Trimming = StringTrimming.Word
                g.DrawString(value, f, br, New RectangleF(c.X, c.Y, c.Width, c.Height), sf)
            End Using
        Else

            Dim flags As TextFormatFlags = TextFormatFlags.Default

            Select Case (align)
                Case ContentAlignment.BottomCenter, ContentAlignment.MiddleCenter, ContentAlignment.TopCenter
                    flags = flags Or TextFormatFlags.HorizontalCenter
                Case ContentAlignment.BottomLeft, ContentAlignment.MiddleLeft, ContentAlignment.TopLeft
                    ' TextFormatFlags.Default is zero, which means left and top, so the left case
                    ' leaves the flags unchanged.
                    flags = flags Or TextFormatFlags.Default
                Case Else
                    flags = flags Or TextFormatFlags.Right
            End Select

            Select Case (align)
                Case ContentAlignment.MiddleCenter, ContentAlignment.MiddleLeft, ContentAlignment.MiddleRight
                    flags = flags Or TextFormatFlags.VerticalCenter
                Case ContentAlignment.BottomCenter, ContentAlignment.BottomLeft, ContentAlignment.BottomRight
                    flags = flags Or TextFormatFlags.Bottom
                Case Else
                    flags = flags Or TextFormatFlags.Top
            End Select


            System.Windows.Forms.TextRenderer.DrawText(g, value, f, c, Me.ForeColor, flags)
        End If

        Return
    End Sub

    Public Overrides Property Text() As String
        Get
            ' Any code reading Text during the base paint, including the base class, gets an empty
            ' string; outside painting, the real text is returned.
            If m_Painting Then
                Return ""
            Else
                Return MyBase.Text
            End If

        End Get
        Set(ByVal value As String)
            MyBase.Text = value
        End Set
    End Property

    Public Property ExtraText() As String
        Get
            Return m_ExtraText
        End Get
        Set(ByVal value As String)
            m_ExtraText = value
            ' Invalidate forces a repaint, because OnPaint's layout depends on whether this value
            ' is empty.
            Me.Invalidate()
        End Set
    End Property

End Class

''' <summary>
''' Base of the wrappers: holds the button reference that every derived property reads and writes
''' through.
''' </summary>
Public Class UIButtonProperty
    Protected m_Button As UIButton
    Public Sub New(ByVal b As UIButton)
        m_Button = b
    End Sub
End Class

Public Class UIButtonValues
    Inherits UIButtonProperty

    Public Sub New(ByVal b As UIButton)
        MyBase.New(b)
    End Sub

    Public Property Text() As String
        Get
            Return m_Button.Text
        End Get
        Set(ByVal value As String)
            m_Button.Text = value
        End Set
    End Property

    Public Property ExtraText() As String
        Get
            Return m_Button.ExtraText
        End Get
        Set(ByVal value As String)
            m_Button.ExtraText = value
        End Set
    End Property

    Public Property Image() As Image
        Get
            Return m_Button.Image
        End Get
        Set(ByVal value As Image)
            m_Button.Image = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Heading() As String
        Get
            Return ""
        End Get
        Set(ByVal value As String)

        End Set
    End Property
End Class

Public Class UIButtonState
    Inherits UIButtonProperty

    Public Sub New(ByVal b As UIButton)
        MyBase.New(b)
    End Sub

    Public ReadOnly Property Content() As UIButtonContent
        Get
            Return New UIButtonContent(m_Button)
        End Get
    End Property

    ''' <summary>
    ''' Returns the same kind of view as UIButton.Values, so it also reads and writes the button's
    ''' text, extra text and image.
    ''' </summary>
    Public ReadOnly Property Back() As UIButtonValues
        Get
            Return New UIButtonValues(m_Button)
        End Get
    End Property
End Class

Public Class UIButtonContent
    Inherits UIButtonProperty

    Public Sub New(ByVal b As UIButton)
        MyBase.New(b)
    End Sub

    Public ReadOnly Property ShortText() As UIButtonShortText
        Get
            Return New UIButtonShortText(m_Button)
        End Get
    End Property
End Class

Public Class UIButtonShortText
    Inherits UIButtonProperty

    Public Sub New(ByVal b As UIButton)
        MyBase.New(b)
    End Sub

    ''' <summary>
    ''' Reads and writes the button's own Font, which is used for the main text only; ExtraText
    ''' keeps its fixed font.
    ''' </summary>
    Public Property Font() As Font
        Get
            Return m_Button.Font
        End Get
        Set(ByVal value As Font)
            m_Button.Font = value
        End Set
    End Property

    Public Property Trim() As Integer
        Get
            Return 0
        End Get
        Set(ByVal value As Integer)
        End Set
    End Property
End Class
