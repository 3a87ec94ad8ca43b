''' <summary>
''' Editable text model for a drawn text box. It keeps the string, a selection as a start plus a
''' length in UTF-16 units, and an editing flag. Key presses, command keys, clipboard actions and
''' mouse drags are turned into edits of that state. Edits go through DeleteSelection and
''' String.Insert, then assign Text and raise TextChanged. Keyboard editing only takes effect
''' between BeginEdit, which selects all the text, and EndEdit or Escape. Caret movement steps over
''' surrogate pairs so the caret never sits between the two halves. Subclasses supply measuring, hit
''' testing and vertical movement.
''' </summary>
Public MustInherit Class GraphicsText
    Inherits GraphicsBase

    Protected m_Properties As GraphicsTextProperties
    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)
    Public Event EditingChanged(ByVal sender As Object, ByVal e As EventArgs)
    Private m_Text As String = ""
    Private m_SelectionStart As Integer
    Private m_SelectionLength As Integer
    ''' <summary>
    ''' Anchor of a mouse drag: the caret position at mouse down, against which later pointer
    ''' positions form the selection.
    ''' </summary>
    Private m_InitialPosition As Integer
    Private m_Editing As Boolean = False
    Protected m_CursorBlink As Boolean = False
    Public MustOverride Function GetDimensions() As GraphicsVector2

    Protected m_Drag As New GraphicsDrag()
    Public Sub New(ByVal prop As GraphicsTextProperties)
        m_Properties = prop
    End Sub

    Public Property CursorBlink As Boolean
        Get
            Return m_CursorBlink
        End Get
        Set(ByVal value As Boolean)
            m_CursorBlink = value
        End Set
    End Property

    Public ReadOnly Property Editing As Boolean
        Get
            Return m_Editing
        End Get
    End Property

    ''' <summary>
    ''' Only the first call has an effect, and it selects the whole text so that typing replaces it.
    ''' </summary>
    Public Overridable Sub BeginEdit(ByVal v As GraphicsVector2)
        If Not m_Editing Then
            m_Editing = True
            Dim text As String = m_Text
            ' The fields are set directly, so OnSelectionChanged is not called here.
            m_SelectionStart = 0
            m_SelectionLength = text.Length


        End If
    End Sub


    Public Overridable Sub EndEdit()
        m_Editing = False
        OnSelectionChanged()
    End Sub

    Public Sub CopyTo(ByVal t As GraphicsText)
        ' Selection offsets only make sense for identical text, so nothing is copied when the
        ' strings differ.
        If t.m_Text = m_Text Then
            t.m_SelectionStart = m_SelectionStart
            t.m_SelectionLength = m_SelectionLength
            t.m_Editing = m_Editing
            t.OnSelectionChanged()
        End If
    End Sub
    ''' <summary>
    ''' Clamps the caret to the text length, removes any selection, inserts the clipboard text, and
    ''' moves the caret past it. For example, with "abc", start 1 and length 1, pasting "XY" first
    ''' gives "ac" with start 1, then "aXYc" with start 3. Empty clipboard text changes nothing.
    ''' </summary>
    Public Sub Paste(ByVal u As GraphicsUserInterface)

        Using cp As GraphicsClipboard = GraphicsClipboard.FromClipboard(u)
            Dim text As String = cp.GetText()
            If Not String.IsNullOrEmpty(text) Then
                Dim txt As String = m_Text
                If m_SelectionStart > txt.Length Then
                    m_SelectionStart = txt.Length
                End If
                If m_SelectionLength > 0 Then
                    txt = DeleteSelection(txt)
                End If
                txt = txt.Insert(m_SelectionStart, text)
                m_SelectionStart += text.Length
                Me.Text = txt
                OnTextChangedEvent()
            End If
        End Using
    End Sub
    Public Sub Copy(ByVal u As GraphicsUserInterface, ByVal [cut] As Boolean)

        ' Nothing happens without a selection. A cut still removes the selection even if the
        ' selected text was empty and nothing reached the clipboard.
        If m_SelectionLength > 0 Then
            Dim t As String = SelectedText
            If Not String.IsNullOrEmpty(t) Then
                Dim c As GraphicsClipboard = New GraphicsClipboard()
                c.SetText(t)
                c.ToClipboard(u)
            End If
            If [cut] Then
                Dim tt As String = m_Text
                tt = DeleteSelection(tt)
                Me.Text = tt
                OnTextChangedEvent()
            End If
        End If
        
    End Sub

    Public Sub CommandPress(ByVal u As GraphicsUserInterface, ByVal a As GraphicsCommandKey)

        If Editing Then
            Select Case a
                Case GraphicsCommandKey.Left
                    If m_SelectionStart > 0 Then
                        m_SelectionStart -= 1
                    End If
                    ' After stepping left, the caret may sit between a high and a low surrogate;
                    ' stepping once more puts it before the whole pair.
                    If m_SelectionStart > 0 AndAlso Char.IsSurrogatePair(Text, m_SelectionStart - 1) Then
                        m_SelectionStart -= 1
                    End If
                    m_SelectionLength = 0
                Case GraphicsCommandKey.Right
                    If m_SelectionStart < m_Text.Length Then
                        m_SelectionStart += 1
                    End If
                    ' If the step right lands between the two halves of a pair, the caret moves
                    ' past the low surrogate; this needs the position to be inside the text.
                    If m_SelectionStart > 0 And m_SelectionStart < m_Text.Length AndAlso Char.IsSurrogatePair(Text, m_SelectionStart - 1) Then
                        m_SelectionStart += 1
                    End If
                    m_SelectionLength = 0
                Case GraphicsCommandKey.Up
                    MoveUpDown(True)
                Case GraphicsCommandKey.Down
                    MoveUpDown(False)
                Case GraphicsCommandKey.Delete
                    ' With no selection, Delete selects the next unit, or two units when it starts
                    ' a surrogate pair, so DeleteSelection removes forward. At the end of the text
                    ' nothing is removed, but TextChanged is still raised.
                    If m_SelectionLength = 0 Then
                        m_SelectionLength = 1
                        If m_SelectionStart >= 0 AndAlso m_SelectionStart < m_Text.Length AndAlso Char.IsSurrogatePair(m_Text, m_SelectionStart) Then
                            m_SelectionLength = 2
                        End If
                    End If
                    Text = DeleteSelection(m_Text)
                    OnTextChangedEvent()

              
            End Select


        End If
    End Sub

    Public Sub KeyPress(ByVal u As GraphicsUserInterface, ByVal key As Char)

        If Editing Then
            Dim tt As String = m_Text
            ' Clamps the caret in case the text has become shorter than the stored start.
            If m_SelectionStart > tt.Length Then m_SelectionStart = tt.Length
            Select Case key
                ' Control codes 25 and 26 are swallowed so that they insert nothing.
                Case ChrW(25), ChrW(26)
                Case ChrW(8) 'BackSpace
                    ' Without a selection this removes the character before the caret; at position
                    ' 0 with no selection nothing happens.
                    If m_SelectionStart > 0 Or m_SelectionLength > 0 Then
                        Text = DeleteSelection(tt)
                        OnTextChangedEvent()
                    End If
                Case ChrW(3) : Copy(u, False)
                Case ChrW(24) : Copy(u, True)
                Case ChrW(22) : Paste(u)
                Case ChrW(1) : m_SelectionStart = 0 : m_SelectionLength = tt.Length
                Case ChrW(27)
                    EndEdit()
                    RaiseEvent EditingChanged(Me, EventArgs.Empty)
                Case Else
                    ' Printable characters and Enter are inserted, with Enter stored as CR LF, so
                    ' the caret advances by 2.
                    If Not Char.IsControl(key) Or key = vbCr Then
                        Dim kstring As String = key.ToString()
                        If key = vbCr Then
                            kstring = vbCrLf
                        End If
                        If m_SelectionLength > 0 Then
                            tt = DeleteSelection(tt)
                        End If
                        tt = tt.Insert(m_SelectionStart, kstring)
                        m_SelectionStart += kstring.Length
                        Text = tt
                        OnTextChangedEvent()

                    End If
            End Select

        End If
    End Sub

    ''' <summary>
    ''' With a selection it removes exactly that range. With none it acts as Backspace: it steps
    ''' back one unit and removes a whole CR LF pair if the caret touched it. For example, in
    ''' "ab"+CR+LF+"c" with the caret at 4, start becomes 3, then 2, with size 2, giving "abc". With
    ''' the caret at 3, between CR and LF, the ElseIf removes the same pair. It returns the text
    ''' unchanged at position 0.
    ''' </summary>
    Public Function DeleteSelection(ByVal t As String) As String
        Dim size As Integer = m_SelectionLength

        If m_SelectionLength = 0 Then
            If m_SelectionStart > 0 Then
                m_SelectionStart -= 1
                size = 1
                If m_SelectionStart > 0 AndAlso t.Length > m_SelectionStart AndAlso
                    t.Substring(m_SelectionStart - 1, 2) = vbCrLf Then
                    m_SelectionStart -= 1
                    size = 2
                ElseIf t.Length > m_SelectionStart + 1 AndAlso
                    t.Substring(m_SelectionStart, 2) = vbCrLf Then
                    size = 2
                End If

            Else
                Return t
            End If
        End If
        m_SelectionLength = 0
        ' The selection length is reset even when start is at or past the end, in which case
        ' nothing is removed.
        If (t.Length > m_SelectionStart) Then


            ' If start lies between the halves of a pair, the range is widened one unit to the
            ' left so the whole pair goes.
            If m_SelectionStart > 0 AndAlso Char.IsSurrogatePair(t, m_SelectionStart - 1) Then
                m_SelectionStart -= 1
                size += 1
            End If

            t = t.Remove(m_SelectionStart, size)
        End If
        Return t
    End Function

    ''' <summary>
    ''' Collapses the selection, places the caret at the hit-tested position (moved off the middle
    ''' of any surrogate pair), and records it as the drag anchor.
    ''' </summary>
    Public Sub MouseDown(ByVal v As GraphicsVector2)
        If Editing Then
            m_Drag.Begin(v, False)
            m_SelectionLength = 0
            Dim pos As Integer = HitTestPosition(v)
            pos = CorrectSurrogatePosition(pos)
            Me.SelectionStart = pos
            m_InitialPosition = Me.SelectionStart

        End If
    End Sub

    ''' <summary>
    ''' The selection spans from the anchor to the pointer in either direction; for example, with
    ''' the anchor at 5 and the pointer at 2, the result is start 2 and length 3.
    ''' </summary>
    Public Sub MouseMove(ByVal v As GraphicsVector2)

        If m_Drag.Dragging Then
            m_Drag.Move(v)
            Dim pos As Integer = HitTestPosition(v)
            pos = CorrectSurrogatePosition(pos)
            If pos < m_InitialPosition Then
                SetSelection(pos, m_InitialPosition - pos)

            Else
                SetSelection(m_InitialPosition, pos - m_InitialPosition)
            End If


        End If
    End Sub

    Private Function CorrectSurrogatePosition(ByVal p As Integer) As Integer
        ' A position between a high and a low surrogate is moved back to the start of the pair;
        ' positions 0 and the text length are returned as they are.
        If p > 0 And p < Text.Length AndAlso Char.IsSurrogatePair(Text, p - 1) Then
            Return p - 1
        Else
            Return p
        End If
    End Function

    Public Sub MouseUp()
        If m_Drag.Dragging Then
            m_Drag.End()

        End If
    End Sub

    Protected Overridable Function HitTestPosition(ByVal v As GraphicsVector2) As Integer
        ' Without an override, every click places the caret at the start.
        Return 0
    End Function

    Public Overridable Sub MoveUpDown(ByVal up As Boolean)

    End Sub

    Public Property SelectionStart As Integer
        Get
            Return m_SelectionStart
        End Get
        Set(ByVal value As Integer)
            If m_SelectionStart <> value Then
                m_SelectionStart = value
                OnSelectionChanged()
            End If
        End Set
    End Property

    Public Property SelectionLength As Integer
        Get
            Return m_SelectionLength
        End Get
        Set(ByVal value As Integer)
            If m_SelectionLength <> value Then
                m_SelectionLength = value
                OnSelectionChanged()
            End If
        End Set
    End Property

    Public Sub SetSelection(ByVal start As Integer, ByVal length As Integer)
        ' The hook is called only when start or length actually changes.
        If m_SelectionLength <> length Or m_SelectionStart <> start Then
            m_SelectionStart = start
            m_SelectionLength = length
            OnSelectionChanged()
        End If
    End Sub

    Public ReadOnly Property SelectedText As String
        Get
            ' String.Substring throws if start plus length exceeds the text length, so the
            ' selection must stay within the text.
            Return m_Text.Substring(m_SelectionStart, m_SelectionLength)
        End Get
    End Property

    Public Property Text As String
        Get
            Return m_Text
        End Get
        Set(ByVal value As String)
            ' When start and length are both 0, new text moves the caret to its end. Only the
            ' OnTextChanged hook runs here; the TextChanged event is raised separately by the edit
            ' methods through OnTextChangedEvent.
            If m_Text <> value Then
                m_Text = value
                If m_SelectionStart = 0 And m_SelectionLength = 0 Then
                    m_SelectionStart = m_Text.Length
                    OnSelectionChanged()
                End If

                OnTextChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property Properties As GraphicsTextProperties
        Get
            Return m_Properties
        End Get
    End Property

    Protected Overridable Sub OnTextChanged()

    End Sub

    Protected Overridable Sub OnTextChangedEvent()
        RaiseEvent TextChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overridable Sub OnSelectionChanged()
      
    End Sub


End Class
