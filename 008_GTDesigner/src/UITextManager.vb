' Keeps the ribbon's text controls and the text objects in the current selection in step, in both
' directions. UpdateTextUI reads the selection into the controls between BeginUpdate and
' EndUpdate. The font name and size shown cover every selected object, and the other controls
' follow the first object only. Each control handler returns early while Updating is true;
' otherwise it writes the control's value to every selected TextObjectBase, normally inside a
' CreateUndoMulti scope. The constructor wires and fills all controls before its first
' UpdateTextUI call, and the alignment buttons are kept mutually exclusive through the m_HAlign
' and m_VAlign arrays.
Imports System.Windows.Forms
Imports GraphicsEngine
Imports C1.Win.C1Ribbon
Imports C1.Win.C1Input

Public Class UITextManager  : Inherits UIManagerBase

    Private WithEvents m_Font As UIFontComboBox
    Private WithEvents m_Size As ComboBox
    Private WithEvents m_FontWeight As RibbonComboBox

    Private WithEvents m_Italic As RibbonToggleButton
    Private WithEvents m_Underline As RibbonToggleButton
    Private WithEvents m_Strikethrough As RibbonToggleButton
    Private WithEvents m_Uppercase As RibbonToggleButton

    Private WithEvents m_Left As RibbonToggleButton
    Private WithEvents m_Center As RibbonToggleButton
    Private WithEvents m_Right As RibbonToggleButton
    Private WithEvents m_Justify As RibbonToggleButton
    Private WithEvents m_RTL As RibbonToggleButton
    Private WithEvents m_Top As RibbonToggleButton
    Private WithEvents m_Middle As RibbonToggleButton
    Private WithEvents m_Bottom As RibbonToggleButton

    Private WithEvents m_WordWrapping As RibbonToggleButton

    ''' <summary>
    ''' Created in the constructor for the given device and handed to m_Font.Init. This class
    ''' disposes it in DisposeInternal.
    ''' </summary>
    Private m_FontList As GraphicsFontDisplayList

    ''' <summary>
    ''' Button groups that SetHAlignToggle and SetVAlignToggle walk to leave exactly one button of
    ''' each group pressed.
    ''' </summary>
    Private m_HAlign() As RibbonToggleButton
    Private m_VAlign() As RibbonToggleButton

    ''' <summary>
    ''' Its items are rebuilt in the constructor, one RibbonToggleButton per GraphicsAutoSize value,
    ''' and each item's Tag holds that value.
    ''' </summary>
    Private m_AutoSize As RibbonMenu

    ''' <summary>
    ''' Integer track bar in percent; its value divided by 100 becomes LineSpacing.
    ''' </summary>
    Private WithEvents m_LineHeightValue As UITrackTextBar
    Private m_LineHeightHost As UITrackBarControlHost

    ''' <summary>
    ''' Integer track bar in half steps; its value divided by 2 becomes LetterSpacing, so -10..10
    ''' covers -5..5.
    ''' </summary>
    Private WithEvents m_LetterSpacingValue As UITrackTextBar
    Private m_LetterSpacingHost As UITrackBarControlHost

    ''' <summary>
    ''' Refreshes the text controls before the base class does its own update.
    ''' </summary>
    Protected Overrides Sub UpdateUI()
        UpdateTextUI()
        MyBase.UpdateUI()
    End Sub

    ''' <summary>
    ''' Applies the typed size to every selected text object. Text that doesn't parse as a Single is
    ''' ignored. Since this runs on every text change, each parsable intermediate text (typing 1 and
    ''' then 12) is applied in its own undo scope.
    ''' </summary>
    Private Sub m_Size_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Size.TextChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Dim v As Single = Nothing
            If Single.TryParse(m_Size.Text, v) Then
                Using CreateUndoMulti("Font Size")
                    For Each o In tt
                        o.FontSize = v
                    Next
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the first selected object only if it is a text object. A later text object in the
    ''' selection doesn't count, so a selection that starts with a non-text object yields Nothing.
    ''' </summary>
    Private Function GetTextObject() As TextObjectBase
        Dim o = GetFirstObject()
        If o IsNot Nothing AndAlso TypeOf o Is TextObjectBase Then
            Return DirectCast(o, TextObjectBase)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Filters the selection down to text objects. It returns Nothing only when GetAllObjects does;
    ''' a selection without text gives an empty array, and callers then loop zero times.
    ''' </summary>
    Private Function GetTextObjects() As TextObjectBase()
        Dim oo = GetAllObjects()
        If oo IsNot Nothing Then
            Dim tt As New List(Of TextObjectBase)
            For Each obj In oo
                If TypeOf obj Is TextObjectBase Then
                    tt.Add(DirectCast(obj, TextObjectBase))
                End If
            Next
            Return tt.ToArray
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the display name that all text objects in oo share, or an empty string as soon as
    ''' two differ. For example, names A, A, B give empty, while A, A give A. Non-text objects are
    ''' skipped.
    ''' </summary>
    Private Function GetDisplayNameMulti(ByVal oo() As GraphicsObject) As String
        Dim r As String = ""
        For Each obj In oo
            If TypeOf obj Is TextObjectBase Then
                Dim o = DirectCast(obj, TextObjectBase)
                Dim n = GraphicsFontBase.GetDisplayName(o.FontFamily, o.FontStretch)
                If r = "" Then
                    r = n
                ElseIf r <> n Then
                    Return ""
                End If
            End If

        Next
        Return r
    End Function

    Private Sub UpdateTextUI()
        BeginUpdate()

        Dim oo() = GetAllObjects()
        Dim o = GetTextObject()
        ' The groups are enabled only when something is selected and the first selected object is
        ' text; otherwise SetGroups(False) disables them and no control values change.
        If oo IsNot Nothing AndAlso o IsNot Nothing Then
            SetGroups(True)

            ' Font and size use the multi-object helpers so mixed selections show no single value;
            ' every control after this reflects only the first text object o.
            m_Font.Text = GetDisplayNameMulti(oo)
            m_Size.Text = GetPropertyStringMulti(oo, "FontSize")

            Select Case o.TextAlign
                Case GraphicsTextAlign.Left
                    SetHAlignToggle(m_Left)
                Case GraphicsTextAlign.Center
                    SetHAlignToggle(m_Center)
                Case GraphicsTextAlign.Right
                    SetHAlignToggle(m_Right)
                Case GraphicsTextAlign.Justify
                    SetHAlignToggle(m_Justify)
            End Select

            ' Only Regular and Italic are mapped; any other FontStyle value leaves m_Italic as it
            ' was.
            Select Case o.FontStyle
                Case GraphicsFontStyle.Regular
                    m_Italic.Pressed = False
                Case GraphicsFontStyle.Italic
                    m_Italic.Pressed = True
            End Select

            UIHelper.FillFontWeights(m_FontWeight, o.FontWeight)

            ' The model's Center vertical value maps to the m_Middle button.
            Select Case o.VerticalAlign
                Case GraphicsVerticalAlign.Top
                    SetVAlignToggle(m_Top)
                Case GraphicsVerticalAlign.Center
                    SetVAlignToggle(m_Middle)
                Case GraphicsVerticalAlign.Bottom
                    SetVAlignToggle(m_Bottom)
            End Select

            If o.WordWrapping = GraphicsWordWrapping.On Then
                m_WordWrapping.Pressed = True
            Else
                m_WordWrapping.Pressed = False
            End If

            If o.ReadingDirection = GraphicsReadingDirection.RightToLeft Then
                m_RTL.Pressed = True
            Else
                m_RTL.Pressed = False
            End If

            ' Tests the Uppercase bit alone, because TextEffect is a flag set that can hold other
            ' effects.
            If (o.TextEffect And GraphicsTextEffect.Uppercase) = GraphicsTextEffect.Uppercase Then
                m_Uppercase.Pressed = True
            Else
                m_Uppercase.Pressed = False
            End If

            ' Both buttons are cleared first, so a decoration missing from the collection reads as
            ' unpressed; the loop then presses only those it finds.
            m_Strikethrough.Pressed = False
            m_Underline.Pressed = False

            With o.TextDecorations
                For i = 0 To .Count - 1
                    Dim d = DirectCast(.Item(i), GraphicsTextDecoration)
                    If d.Location = GraphicsTextDecorationLocation.Strikethrough Then
                        m_Strikethrough.Pressed = True
                    ElseIf d.Location = GraphicsTextDecorationLocation.Underline Then
                        m_Underline.Pressed = True
                    End If
                Next
            End With

            ' AutoSize exists only on TextObject; for other text objects the menu items keep their
            ' previous pressed state.
            If TypeOf o Is TextObject Then
                Dim t = DirectCast(o, TextObject)
                For Each mi As RibbonToggleButton In m_AutoSize.Items
                    If mi.Tag = t.AutoSize Then
                        mi.Pressed = True
                    Else
                        mi.Pressed = False
                    End If
                Next
            End If
            ' A LineSpacing of 0 is shown as 1, that is 100 percent. Values from 0 to 2 are scaled
            ' by 100, so 1.5 gives 150; values outside that range leave the bar untouched.
            Dim fLineHeight = o.LineSpacing
            If fLineHeight = 0 Then fLineHeight = 1
            If fLineHeight >= 0 And fLineHeight <= 2 Then
                m_LineHeightValue.Value = CInt(fLineHeight * 100)
            End If

            ' Scaled by 2 to match the bar's -10..10 range, so 2.5 shows as 5. Values outside
            ' -5..5 leave the bar untouched.
            Dim fLetterSpacing = o.LetterSpacing
            If fLetterSpacing >= -5 And fLetterSpacing <= 5 Then
                m_LetterSpacingValue.Value = CInt(fLetterSpacing * 2)
            End If
        Else
            SetGroups(False)
        End If

        EndUpdate()
    End Sub

    ''' <summary>
    ''' Copies both family name and stretch from the chosen font, the same pair
    ''' GraphicsFontDisplayName reads back in GetDisplayNameMulti, so the combo shows the chosen
    ''' name after the next refresh.
    ''' </summary>
    Private Sub m_Font_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Font.TextChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Using CreateUndoMulti("Font")
                Dim f = m_Font.GetSelectedFont
                For Each o In tt
                    o.FontFamily = f.FamilyName
                    o.FontStretch = f.Stretch
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Stores the supplied controls and prepares their contents. The font list must exist before
    ''' m_Font.Init. The alignment arrays are built only after their buttons are assigned, because
    ''' the arrays copy the field values present at that moment.
    ''' </summary>
    Public Sub New(ByVal dev As GraphicsDevice, ByVal f As UIFontComboBox, ByVal s As ComboBox, ByVal cmdI As RibbonToggleButton, ByVal cmdU As RibbonToggleButton, ByVal cmdST As RibbonToggleButton, ByVal cmdLeft As RibbonToggleButton, ByVal cmdCenter As RibbonToggleButton, ByVal cmdRight As RibbonToggleButton, ByVal cmdJustify As RibbonToggleButton, ByVal cmdTop As RibbonToggleButton, ByVal cmdMiddle As RibbonToggleButton, ByVal cmdBottom As RibbonToggleButton, ByVal cmdWordWrap As RibbonToggleButton, ByVal cmdUppercase As RibbonToggleButton, ByVal groups() As RibbonGroup, ByVal mnuTextAutoSize As RibbonMenu, ByVal rtl As RibbonToggleButton, ByVal cboFontWeight As RibbonComboBox, ByVal mnuTextLineHeight As RibbonMenu, ByVal mnuTextLetterSpacing As RibbonMenu)
        m_Groups = groups

        m_FontList = New GraphicsFontDisplayList(dev, New GraphicsSize(250, 600))
        m_Font = f
        m_Font.Init(m_FontList)
        m_Size = s

        m_FontWeight = cboFontWeight

        m_Italic = cmdI
        m_Underline = cmdU
        m_Strikethrough = cmdST

        m_Left = cmdLeft
        m_Center = cmdCenter
        m_Right = cmdRight
        m_Justify = cmdJustify

        m_RTL = rtl

        m_Top = cmdTop
        m_Middle = cmdMiddle
        m_Bottom = cmdBottom

        m_HAlign = New RibbonToggleButton() {m_Left, m_Center, m_Right, m_Justify}
        m_VAlign = New RibbonToggleButton() {m_Top, m_Middle, m_Bottom}

        m_WordWrapping = cmdWordWrap
        m_Uppercase = cmdUppercase

        ' Size choices: 8 to 11 by 1, 12 to 28 by 2, then 36 to 228 by 12, 30 entries in all.
        s.Items.Clear()
        For i = 8 To 11
            s.Items.Add(i.ToString)
        Next
        For i = 12 To 28 Step 2
            s.Items.Add(i.ToString)
        Next
        For i = 36 To 228 Step 12
            s.Items.Add(i.ToString)
        Next

        ' The host wraps a UITrackTextBar; casting its Control gives the WithEvents field its
        ' events, and the host itself is what goes into the ribbon menu.
        m_LineHeightHost = New UITrackBarControlHost()
        m_LineHeightValue = DirectCast(m_LineHeightHost.Control, UITrackTextBar)
        m_LineHeightValue.Label = "Line Spacing %"
        m_LineHeightValue.Minimum = 1
        m_LineHeightValue.Maximum = LINEHEIGHT_MAX
        mnuTextLineHeight.Items.Add(m_LineHeightHost)

        m_LetterSpacingHost = New UITrackBarControlHost()
        m_LetterSpacingValue = DirectCast(m_LetterSpacingHost.Control, UITrackTextBar)
        m_LetterSpacingValue.Label = "Letter Spacing"
        m_LetterSpacingValue.Minimum = -10
        m_LetterSpacingValue.Maximum = 10
        mnuTextLetterSpacing.Items.Add(m_LetterSpacingHost)

        m_AutoSize = mnuTextAutoSize
        m_AutoSize.Items.Clear()
        ' Builds one toggle per enum value. A shared ToggleGroupName groups them, Tag carries the
        ' value for both reading and writing, and the handler is attached by AddHandler because
        ' these items aren't WithEvents fields.
        For Each a As GraphicsAutoSize In System.Enum.GetValues(GetType(GraphicsAutoSize))
            Dim mi As New RibbonToggleButton
            mi.Text = a.ToString
            mi.Tag = a
            mi.ToggleGroupName = "AutoSize"
            m_AutoSize.Items.Add(mi)
            AddHandler mi.PressedChanged, AddressOf AutoSize_PressedChanged
        Next

        ' Brings the new controls in line with whatever is selected at construction.
        UpdateTextUI()
    End Sub

    ''' <summary>
    ''' In a toggle group both the released and the newly pressed item raise this event. Only the
    ''' pressed one writes its Tag value, though an undo scope is opened either way, and objects
    ''' that aren't TextObject are skipped.
    ''' </summary>
    Private Sub AutoSize_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If Updating Then Return
        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Using CreateUndoMulti("Text AutoSize")
                Dim mi = DirectCast(sender, RibbonToggleButton)
                If mi.Pressed Then
                    For Each o In tt
                        If TypeOf o Is TextObject Then
                            DirectCast(o, TextObject).AutoSize = mi.Tag
                        End If
                    Next
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Every selected text object gets the same style, Italic when pressed and Regular when not.
    ''' </summary>
    Private Sub m_Italic_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Italic.PressedChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Using CreateUndoMulti("Italic")
                For Each o In tt
                    If m_Italic.Pressed Then
                        o.FontStyle = GraphicsFontStyle.Italic
                    Else
                        o.FontStyle = GraphicsFontStyle.Regular
                    End If
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Each horizontal button delegates to SetHAlign with its own alignment value and itself as the
    ''' button to keep pressed.
    ''' </summary>
    Private Sub m_Justify_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Justify.PressedChanged
        If Updating Then Return
        SetHAlign(GraphicsTextAlign.Justify, DirectCast(sender, RibbonToggleButton))
    End Sub

    Private Sub m_Right_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Right.PressedChanged
        If Updating Then Return
        SetHAlign(GraphicsTextAlign.Right, DirectCast(sender, RibbonToggleButton))
    End Sub

    Private Sub m_Center_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Center.PressedChanged
        If Updating Then Return
        SetHAlign(GraphicsTextAlign.Center, DirectCast(sender, RibbonToggleButton))
    End Sub

    Private Sub m_Left_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Left.PressedChanged
        If Updating Then Return
        SetHAlign(GraphicsTextAlign.Left, DirectCast(sender, RibbonToggleButton))
    End Sub

    ''' <summary>
    ''' Shared by the underline and strikethrough buttons; sender picks the decoration location. The
    ''' undo entry is taken by AddUndo on the affected objects before any collection changes, not
    ''' through a Using scope.
    ''' </summary>
    Private Sub m_Underline_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Underline.PressedChanged, m_Strikethrough.PressedChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            AddUndo("Text Effects", tt)

            Dim location As GraphicsTextDecorationLocation = GraphicsTextDecorationLocation.Strikethrough
            If sender Is m_Underline Then
                location = GraphicsTextDecorationLocation.Underline
            End If

            Dim b = DirectCast(sender, RibbonToggleButton)

            ' Per object: find the first decoration at this location; remove it when the button is
            ' released, or add a new one when it is pressed and none exists. Exit For stops
            ' indexing right after a Remove has shifted the collection.
            For Each o In tt
                With o.TextDecorations
                    Dim found As Boolean = False
                    For i = 0 To .Count - 1
                        Dim d = DirectCast(.Item(i), GraphicsTextDecoration)
                        If d.Location = location Then
                            found = True
                            If Not b.Pressed Then .Remove(d)
                            Exit For
                        End If
                    Next

                    If b.Pressed And Not found Then
                        Dim td As New GraphicsTextDecoration
                        td.Location = location
                        .Add(td)
                    End If
                End With
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each vertical button delegates to SetVAlign with its value and itself.
    ''' </summary>
    Private Sub m_Top_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Top.PressedChanged
        If Updating Then Return
        SetVAlign(GraphicsVerticalAlign.Top, DirectCast(sender, RibbonToggleButton))
    End Sub

    Private Sub m_Bottom_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Bottom.PressedChanged
        If Updating Then Return
        SetVAlign(GraphicsVerticalAlign.Bottom, DirectCast(sender, RibbonToggleButton))
    End Sub

    Private Sub m_Middle_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Middle.PressedChanged
        If Updating Then Return
        SetVAlign(GraphicsVerticalAlign.Center, DirectCast(sender, RibbonToggleButton))
    End Sub

    ''' <summary>
    ''' The undo scope opens before the objects are collected, so it is created even when the
    ''' selection holds no text.
    ''' </summary>
    Private Sub m_RTL_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_RTL.PressedChanged
        If Updating Then Return

        Using CreateUndoMulti("Text RTL")
            Dim tt() = GetTextObjects()
            If tt IsNot Nothing Then
                For Each o In tt
                    If m_RTL.Pressed Then
                        If o IsNot Nothing Then
                            o.ReadingDirection = GraphicsReadingDirection.RightToLeft
                        End If
                    Else
                        If o IsNot Nothing Then
                            o.ReadingDirection = GraphicsReadingDirection.LeftToRight
                        End If
                    End If
                Next
            End If
        End Using
    End Sub

    Private Sub m_WordWrapping_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_WordWrapping.PressedChanged
        If Updating Then Return

        Using CreateUndoMulti("Text WordWrap")
            Dim tt() = GetTextObjects()
            If tt IsNot Nothing Then
                For Each o In tt
                    If m_WordWrapping.Pressed Then
                        If o IsNot Nothing Then
                            o.WordWrapping = GraphicsWordWrapping.On
                        End If
                    Else
                        If o IsNot Nothing Then
                            o.WordWrapping = GraphicsWordWrapping.Off
                        End If
                    End If
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Sets or clears only the Uppercase bit with Or and And Not, so other effects in TextEffect
    ''' survive both ways.
    ''' </summary>
    Private Sub m_Uppercase_PressedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Uppercase.PressedChanged
        If Updating Then Return

        Using CreateUndoMulti("Text Uppercase")
            Dim tt() = GetTextObjects()
            If tt IsNot Nothing Then
                For Each o In tt
                    If m_Uppercase.Pressed Then
                        If o IsNot Nothing Then
                            o.TextEffect = o.TextEffect Or GraphicsTextEffect.Uppercase
                        End If
                    Else
                        If o IsNot Nothing Then
                            o.TextEffect = o.TextEffect And Not GraphicsTextEffect.Uppercase
                        End If
                    End If
                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Acts only on a press. SetHAlignToggle releases the other buttons outside an update, and
    ''' their PressedChanged calls reach here with Pressed false and do nothing.
    ''' </summary>
    Private Sub SetHAlign(ByVal a As GraphicsTextAlign, ByVal b As RibbonToggleButton)
        If b.Pressed Then
            Dim tt() = GetTextObjects()
            If tt IsNot Nothing Then
                Using CreateUndoMulti("Text HAlign")
                    For Each o In tt
                        o.TextAlign = a
                    Next
                End Using
                SetHAlignToggle(b)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Vertical counterpart of SetHAlign, with the same press-only rule.
    ''' </summary>
    Private Sub SetVAlign(ByVal a As GraphicsVerticalAlign, ByVal b As RibbonToggleButton)
        If b.Pressed Then
            Dim tt() = GetTextObjects()
            If tt IsNot Nothing Then
                Using CreateUndoMulti("Text VAlign")
                    For Each o In tt
                        o.VerticalAlign = a
                    Next
                End Using
                SetVAlignToggle(b)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Presses the given button and releases the rest. Pressed is written only when it differs, so
    ''' buttons already in the right state raise no PressedChanged event.
    ''' </summary>
    Private Sub SetVAlignToggle(ByVal enabled As RibbonToggleButton)
        For Each b In m_VAlign
            If b Is enabled Then
                If Not b.Pressed Then b.Pressed = True
            Else
                If b.Pressed Then b.Pressed = False
            End If
        Next
    End Sub

    Private Sub SetHAlignToggle(ByVal enabled As RibbonToggleButton)
        For Each b In m_HAlign
            If b Is enabled Then
                If Not b.Pressed Then b.Pressed = True
            Else
                If b.Pressed Then b.Pressed = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Releases the font list this class created, then lets the base class clean up.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_FontList IsNot Nothing Then
            m_FontList.Dispose()
            m_FontList = Nothing
        End If

        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' Writes the committed weight to every selected text object, passing each object's current
    ''' weight to UIHelper.GetEnumFromCombo along with the combo.
    ''' </summary>
    Private Sub m_FontWeight_ChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_FontWeight.ChangeCommitted
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Using CreateUndoMulti("FontWeight")
                For Each o In tt
                    o.FontWeight = UIHelper.GetEnumFromCombo(m_FontWeight, o.FontWeight)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Converts percent to a factor, so 150 becomes 1.5. No undo scope is opened here, because
    ''' BeginChange has already recorded one entry for the whole drag.
    ''' </summary>
    Private Sub m_LineHeightValue_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_LineHeightValue.ValueChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Dim v As Single = m_LineHeightValue.Value
            v = v / 100

            For Each o In tt
                o.LineSpacing = v
            Next
        End If
    End Sub

    ''' <summary>
    ''' Records one undo entry before the bar starts changing, so a drag of many ValueChanged steps
    ''' undoes in one step. It runs regardless of Updating.
    ''' </summary>
    Private Sub m_LineHeightValue_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_LineHeightValue.BeginChange
        AddUndoMulti("Line Spacing")
    End Sub

    ''' <summary>
    ''' Converts half steps to LetterSpacing, so -3 becomes -1.5. As with line spacing, undo comes
    ''' from BeginChange.
    ''' </summary>
    Private Sub m_LetterSpacingValue_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_LetterSpacingValue.ValueChanged
        If Updating Then Return

        Dim tt() = GetTextObjects()
        If tt IsNot Nothing Then
            Dim v As Single = m_LetterSpacingValue.Value
            v = v / 2

            For Each o In tt
                o.LetterSpacing = v
            Next
        End If
    End Sub

    Private Sub m_LetterSpacingValue_BeginChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_LetterSpacingValue.BeginChange
        AddUndoMulti("Letter Spacing")
    End Sub
End Class
