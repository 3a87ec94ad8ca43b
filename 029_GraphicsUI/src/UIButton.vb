''' <summary>
''' A flat button that draws an optional second line of text (ExtraText) under its Text.
''' </summary>
Public Class UIButton
    Inherits System.Windows.Forms.Button

    Private m_ExtraText As String
    Private m_PaletteMode As PaletteModes = PaletteModes.Inherit

    Public Sub New()
        MyBase.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        MyBase.ForeColor = Color.White
        Me.FlatAppearance.BorderSize = 0
    End Sub

    Public Property PaletteMode() As PaletteModes
        Get
            Return m_PaletteMode
        End Get
        Set(ByVal value As PaletteModes)
            m_PaletteMode = value
        End Set
    End Property

    Public Property ExtraText() As String
        Get
            Return m_ExtraText
        End Get
        Set(ByVal value As String)
            m_ExtraText = value
            Me.Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal pevent As PaintEventArgs)
        MyBase.OnPaint(pevent)
        If String.IsNullOrEmpty(m_ExtraText) = False Then
            ' The second line goes into the lower half in a smaller font.
            Dim c As Rectangle = Me.ClientRectangle
            c.Y += c.Height \ 2
            c.Height \= 2
            Using f As New Font(FontFamily.GenericSansSerif, 8.25F, FontStyle.Regular)
                TextRenderer.DrawText(pevent.Graphics, m_ExtraText, f, c, Me.ForeColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            End Using
        End If
    End Sub

End Class

''' <summary>
''' Where a UIButton takes its colors from: the theme (Inherit), its own BackColor (UseBack) or none.
''' </summary>
Public Enum PaletteModes
    Inherit
    UseBack
    None
End Enum

Public Enum PaletteMode
    Inherit = PaletteModes.Inherit
    UseBack = PaletteModes.UseBack
    None = PaletteModes.None
End Enum

Public Enum UIButtonPaletteMode
    Inherit = PaletteModes.Inherit
    UseBack = PaletteModes.UseBack
    None = PaletteModes.None
End Enum
