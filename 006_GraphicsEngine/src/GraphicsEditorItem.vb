''' <summary>
''' Draws and drives the on-canvas editing handles for one selected graphics object: a dashed
''' outline, a name banner, eight resize notches, a rotate icon and two green alignment guides.
''' Compose places these pieces from the object's edit bounds, and Render sizes and draws them; both
''' do nothing while no object is set. MouseDown decides whether a press starts a resize, starts a
''' rotation or goes to the object itself, and opens an undo step for the first two. MouseMove
''' applies the drag delta to the bounds or the rotation, and MouseUp ends the drag and commits the
''' step. The mouse handlers read m_Object without a null check, so they expect an object to be
''' assigned first. ConfigureAlignment shows guides and nudges the object through AlignmentAdjust
''' until the accumulated snap passes 5 units on either axis.
''' </summary>
Public Class GraphicsEditorItem
    Inherits GraphicsEditorBase

    ' EditNotch
    ' Represents a notch in the UI that is displayed in the editor to resize an object
    '########################################################################################################

    Private Class EditNotch
        ''' <summary>
        ''' Square drawn and hit-tested for this notch; Compose rewrites its location on every pass,
        ''' so it follows the object's bounds.
        ''' </summary>
        Public Rectangle As GraphicsObject
        ''' <summary>
        ''' Assigned on each Compose; MouseMove shows it while the pointer hovers over the notch or
        ''' drags it.
        ''' </summary>
        Public Cursor As GraphicsCursor
        ''' <summary>
        ''' Slot of this notch in m_Notches (0 to 7); MouseMove selects on it to decide which edges
        ''' of the bounds move.
        ''' </summary>
        Public Index As Integer

        ' New
        ' #############################################################################################################

        Sub New(ByVal i As Integer)
            Index = i
        End Sub
    End Class

    Private m_Object As GraphicsObject
    Private m_Outline As RectangleObject
    ''' <summary>
    ''' Upper bound 7 gives eight notches; Compose places 0, 1 and 2 along the top from left to
    ''' right, 3 and 4 at the left and right middles, and 5, 6 and 7 along the bottom.
    ''' </summary>
    Private m_Notches(7) As EditNotch
    ''' <summary>
    ''' Sizes in unscaled units; each use multiplies by m_Scale, e.g. a notch is 16 wide at scale 1
    ''' and 24 at scale 1.5.
    ''' </summary>
    Private Const NOTCH_WIDTH As Integer = 16
    Private Const LABEL_HEIGHT As Integer = 30
    Private Const LABEL_WIDTH As Integer = 200
    Private Const LABEL_FONT_SIZE As Integer = 28
    Private Const LABEL_FONT_SIZE_SMALL As Integer = 20
    ''' <summary>
    ''' Resize drag tracker: begun in MouseDown on a notch, its Move returns the pointer delta in
    ''' MouseMove, and MouseUp ends it.
    ''' </summary>
    Private m_Drag As New GraphicsDrag
    ''' <summary>
    ''' Notch grabbed at mouse down; only read while m_Drag is dragging.
    ''' </summary>
    Private m_DragNotch As EditNotch
    ''' <summary>
    ''' Width divided by height at the start of a resize, used by shift-constrained corner drags; a
    ''' 200 by 100 object gives 2.
    ''' </summary>
    Private m_DragAspectRatio As Single
    Private m_Undo As GraphicsEditorUndo
    Private m_EditMode As Boolean
    Private m_UserInterface As GraphicsUserInterface
    Private m_Label As RectangleObject
    Private m_LabelText As TextObject
    Private m_Alignment(1) As RectangleObject
    ''' <summary>
    ''' Running sum of the adjustments passed to ConfigureAlignment while alignment stays enabled;
    ''' once either axis passes 5, the snapping is released and reversed.
    ''' </summary>
    Private m_AlignmentTotalAdjustment As GraphicsVector2
    Private m_AlignmentEnabled As Boolean = False
    ''' <summary>
    ''' Alignment target points computed once per resize in MouseDown and reused on every move of
    ''' that drag.
    ''' </summary>
    Private m_AlignmentDst() As GraphicsVector2
    Private m_Rotate As ImageObject
    ''' <summary>
    ''' Separate tracker for the rotate icon, so MouseMove and MouseUp can tell a rotation from a
    ''' resize.
    ''' </summary>
    Private m_RotateDrag As New GraphicsDrag
    Private m_Editor As GraphicsEditor
    ''' <summary>
    ''' High-DPI multiplier from the editor; every pixel size below is multiplied by it.
    ''' </summary>
    Private m_Scale As Single = 1.0F

    Sub New(ByVal c As GraphicsCompositionRenderBase,
            ByVal e As GraphicsEditor,
            ByVal u As GraphicsEditorUndo,
            ByVal ui As GraphicsUserInterface)


        ' The scale is read right after the base is built, and must be set before the outline,
        ' notches and icon below are sized.
        MyBase.New(c)

        ' Get scale factor for HDPI displays
        m_Scale = e.GetScale()

        ' Store components
        m_Editor = e
        m_UserInterface = ui

        ' Undo
        m_Undo = u

        ' Rectangle to outline objects
        m_Outline = New RectangleObject(c)
        ' Transparent fill leaves only the dashed stroke around the object; Render supplies its
        ' size from the edit bounds.
        m_Outline.Fill.Color = ColorF.Transparent
        m_Outline.StrokeBrush.Color = ColorF.White
        m_Outline.StrokeStyle.DashStyle = GraphicsDashStyle.Dash
        ' The EditingObject setter restyles this stroke, using 3 scaled units in dark green for
        ' layers and 2 in white otherwise.
        m_Outline.StrokeThickness = 2 * m_Scale
        AddDisp(m_Outline)

        ' Create the two rectangles for alignment
        For a As Integer = 0 To 1
            ' Both guides start hidden; SetAlignmentRectangle positions one and makes it visible,
            ' and DisableAlignment hides both again.
            m_Alignment(a) = New RectangleObject(c)
            m_Alignment(a).Fill.Color = ColorF.Green
            m_Alignment(a).Visible = False
            AddDisp(m_Alignment(a))
        Next

        ' Create notches
        For a As Integer = 0 To m_Notches.Length - 1
            ' The index ties each notch to its slot; its position and cursor are assigned later in
            ' Compose.
            m_Notches(a) = CreateNotch(a)
            AddDisp(m_Notches(a).Rectangle)
        Next

        ' Create the banner that displays the name 
        m_Label = New RectangleObject(c)
        ' Overwritten when an object is assigned: dark green for layer objects, dark blue for all
        ' others.
        m_Label.Fill.Color = ColorF.DarkGreen
        AddDisp(m_Label)

        ' Drawn over the banner at the same location and size; Render fills in the object's name
        ' and font size.
        m_LabelText = New TextObject(c)
        m_LabelText.Fill.Color = ColorF.White
        m_LabelText.VerticalAlign = GraphicsVerticalAlign.Center
        m_LabelText.TextAlign = GraphicsTextAlign.Center
        AddDisp(m_LabelText)

        ' Image that allows user to rotate an object
        m_Rotate = New ImageObject(c)
        ' 32 by 32 icon scaled for DPI; Compose places it to the right of the banner, above the
        ' object.
        m_Rotate.Dimensions = New GraphicsVector(32 * m_Scale, 32 * m_Scale, 0)
        CType(m_Rotate.Bitmap, GraphicsBitmapSource).Source = "resource:rotate32"
        AddDisp(m_Rotate)

    End Sub

    ' CreateNotch
    ' Given the notch index, create a handle that the user can select to resize objects
    '############################################################################################################

    Private Function CreateNotch(ByVal i As Integer) As EditNotch
        ' The notch's index is fixed here, but its location is left unset until Compose runs.
        Dim n As New EditNotch(i)
        Dim o As New RectangleObject(m_Composition)

        ' Square side of NOTCH_WIDTH times scale, with a white fill and a dark gray border.
        o.Width = NOTCH_WIDTH * m_Scale
        o.Height = NOTCH_WIDTH * m_Scale
        o.Fill.Type = GraphicsBrushType.Color
        o.Fill.Color = ColorF.White
        o.StrokeBrush.Type = GraphicsBrushType.Color
        o.StrokeBrush.Color = ColorF.DarkGray
        o.StrokeThickness = 2 * m_Scale
        n.Rectangle = o
        AddDisp(o)
        Return n
    End Function

    ' EditingObject
    ' Get/set the object being edited
    '################################################################################################################

    Public Property EditingObject As GraphicsObject
        Get
            Return m_Object
        End Get
        Set(ByVal Value As GraphicsObject)


            ' End editing current object
            If Value Is Nothing AndAlso m_Object IsNot Nothing Then
                ' EndEdit is called here only when the selection is cleared to Nothing; assigning
                ' a different object directly does not call it.
                m_Object.EndEdit()
            End If


            ' Reassigning the object already held skips the restyling below.
            If Not ReferenceEquals(Value, m_Object) Then
                m_Object = Value


                If m_Object IsNot Nothing Then

                    ' Style the label differently if the object is a LayerObject
                    If TypeOf (m_Object) Is LayerObject Then
                        ' Layer objects get a thicker dark green outline and a matching banner,
                        ' and the rotate icon is hidden, which also makes HitRotate fail for them.
                        m_Outline.StrokeBrush.Color = ColorF.DarkGreen
                        m_Outline.StrokeThickness = 3 * m_Scale
                        m_Label.Fill.Color = ColorF.DarkGreen

                        ' Disable rotating layer objects, its too complicated
                        m_Rotate.Visible = False

                    Else
                        ' Every other object gets the thin white outline, a dark blue banner and a
                        ' visible rotate icon.
                        m_Outline.StrokeBrush.Color = ColorF.White
                        m_Outline.StrokeThickness = 2 * m_Scale
                        m_Label.Fill.Color = ColorF.DarkBlue

                        ' Show rotate
                        m_Rotate.Visible = True

                    End If


                End If
            End If
        End Set
    End Property

    ' LabelHitTest
    ' Return TRUE if the label is at position V
    '#################################################################################################################

    Public Function LabelHitTest(ByVal v As GraphicsVector2) As Boolean
        ' Uses the banner position from the last Compose.
        Return m_Label.HitTest(v)
    End Function

    ' NotchHitTest
    ' Return TRUE if the user cursor is over a resize notch
    '#################################################################################################################

    Public Function NotchHitTest(ByVal v As GraphicsVector2) As Boolean
        ' Same test MouseDown uses to start a resize, so a true result means a press here would
        ' begin one.
        If HitNotch(v) IsNot Nothing Then
            Return True
        Else
            Return False
        End If
    End Function

    ' Compose
    ' Animate the UI
    '#################################################################################################################

    Public Overrides Sub Compose(ctx As GraphicsContext)
        ' Local copy of the current object; nothing is placed or drawn when it is Nothing.
        Dim o As GraphicsObject = m_Object
        Dim r As GraphicsCubeF
        Dim l As GraphicsVector
        Dim s As GraphicsSize
        Dim w As Single
        Dim h As Single
        Dim lw As Single
        Dim cn As EditNotch


        ' Display edit UI for this object
        If o Is Nothing = False Then

            ' Get bounds of this object
            r = o.GetEditBounds()

            ' Location
            l = r.Location
            ' Z is zeroed so the handles sit at depth 0 whatever the object's own depth.
            l.Z = 0

            ' Resize outline
            m_Outline.Location = l
            ' Only the location is set here; Render sets the outline's size from the same bounds.
            m_Outline.Compose(ctx)

            ' Get bounds of composition
            s = m_Composition.Size

            ' Size of notch and label
            w = NOTCH_WIDTH * m_Scale
            ' Banner height and width, scaled like the notch size w.
            h = LABEL_HEIGHT * m_Scale
            lw = LABEL_WIDTH * m_Scale

            ' Resize label
            If o.Y <= h Then
                ' When the object's Y is within one banner height of the top, the banner sits
                ' inside the object's top edge rather than above it; with h = 30 an object at Y 20
                ' gets the banner at its own Y, and one at Y 100 gets it at 70.
                m_Label.Location = New GraphicsVector(l.X + LABEL_HEIGHT, l.Y, 0)
            Else
                m_Label.Location = New GraphicsVector(l.X + LABEL_HEIGHT, l.Y - h, 0)
            End If
            ' Shares the banner's location, and Render gives it the banner's size, so the centred
            ' text lands in the middle of the banner.
            m_LabelText.Location = m_Label.Location
            m_Label.Compose(ctx)
            m_LabelText.Compose(ctx)

            ' Resize rotate
            m_Rotate.Location = New GraphicsVector(l.X + LABEL_HEIGHT + lw + 8, l.Y - (w + 32 + 2), 0)
            ' The icon was placed just above at banner offset plus banner width plus 8, and notch
            ' width plus 34 above the top; at scale 1 that is X = l.X + 238 and Y = l.Y − 50.
            m_Rotate.Compose(ctx)

            ' Display notches
            If r.X <= 0 Or
                    r.Y <= 0 Or
                    r.Right >= s.Width Or
                    r.Bottom >= s.Height Then
                ' Notches inside object
                m_Notches(0).Rectangle.Location = New GraphicsVector(l.X, l.Y, 0)
                ' Bounds touching or crossing any composition edge put the notches inside the
                ' object so they stay on screen. With w = 16 and bounds at (0, 50), 100 by 40,
                ' notch 0 is at (0, 50), notch 2 at (84, 50) and notch 7 at (84, 74).
                m_Notches(1).Rectangle.Location = New GraphicsVector(l.X + r.Width / 2 - w / 2, l.Y, 0)
                m_Notches(2).Rectangle.Location = New GraphicsVector(l.X + r.Width - w, l.Y, 0)
                m_Notches(3).Rectangle.Location = New GraphicsVector(l.X, r.Location.Y + r.Height / 2 - w / 2, 0)
                m_Notches(4).Rectangle.Location = New GraphicsVector(l.X + r.Width - w, r.Location.Y + r.Height / 2 - w / 2, 0)
                m_Notches(5).Rectangle.Location = New GraphicsVector(l.X, l.Y + r.Height - w, 0)
                m_Notches(6).Rectangle.Location = New GraphicsVector(l.X + r.Width / 2 - w / 2, l.Y + r.Height - w, 0)
                m_Notches(7).Rectangle.Location = New GraphicsVector(l.X + r.Width - w, l.Y + r.Height - w, 0)
            Else
                ' Notches outside object
                m_Notches(0).Rectangle.Location = New GraphicsVector(l.X - w, l.Y - w, 0)
                ' Otherwise the notches sit just outside the bounds. For bounds at (100, 100), 200
                ' by 80 with w = 16, notch 0 is at (84, 84), notch 1 at (192, 84), notch 2 at
                ' (300, 84) and notch 4 at (300, 132).
                m_Notches(1).Rectangle.Location = New GraphicsVector(l.X + r.Width / 2 - w / 2, l.Y - w, 0)
                m_Notches(2).Rectangle.Location = New GraphicsVector(l.X + r.Width, l.Y - w, 0)
                m_Notches(3).Rectangle.Location = New GraphicsVector(l.X - w, r.Location.Y + r.Height / 2 - w / 2, 0)
                m_Notches(4).Rectangle.Location = New GraphicsVector(l.X + r.Width, r.Location.Y + r.Height / 2 - w / 2, 0)
                m_Notches(5).Rectangle.Location = New GraphicsVector(l.X - w, l.Y + r.Height, 0)
                m_Notches(6).Rectangle.Location = New GraphicsVector(l.X + r.Width / 2 - w / 2, l.Y + r.Height, 0)
                m_Notches(7).Rectangle.Location = New GraphicsVector(l.X + r.Width, l.Y + r.Height, 0)
            End If


            ' Set cursors
            m_Notches(0).Cursor = GraphicsCursor.SizeNWSE
            ' Cursors follow the handle's direction: corners 0 and 7 use one diagonal and 2 and 5
            ' the other, top and bottom middles are vertical, and side middles are horizontal.
            m_Notches(1).Cursor = GraphicsCursor.SizeNS
            m_Notches(2).Cursor = GraphicsCursor.SizeNESW
            m_Notches(3).Cursor = GraphicsCursor.SizeWE
            m_Notches(4).Cursor = GraphicsCursor.SizeWE
            m_Notches(5).Cursor = GraphicsCursor.SizeNESW
            m_Notches(6).Cursor = GraphicsCursor.SizeNS
            m_Notches(7).Cursor = GraphicsCursor.SizeNWSE

            ' Display notches
            For Each cn In m_Notches
                ' All eight notches are composed on each pass.
                cn.Rectangle.Compose(ctx)
            Next

            ' Display alignment
            If m_Alignment(0).Visible Then m_Alignment(0).Compose(ctx)
            ' Guides are composed only while visible, that is, while ConfigureAlignment has them
            ' enabled.
            If m_Alignment(1).Visible Then m_Alignment(1).Compose(ctx)

        End If

    End Sub

    ' HitNotch
    ' Return the notch that is being selected by point P
    '###########################################################################################################

    Private Function HitNotch(ByVal p As GraphicsVector2) As EditNotch
        ' Iterate all of the notches
        For Each n As EditNotch In m_Notches
            ' Scans in array order and returns the first notch containing p, so where notches
            ' overlap on a tiny object the lower index wins; Nothing means no notch was hit.
            If n.Rectangle.Bounds.Contains(p) Then
                Return n
            End If
        Next

        Return Nothing
    End Function

    ' HitRotate
    ' Return TRUE if P touches the rotate handle
    '#######################################################################################################################

    Private Function HitRotate(ByVal p As GraphicsVector2) As Boolean
        ' A hidden icon, as for layer objects, is never a hit even where its bounds contain p.
        If m_Rotate.Visible AndAlso m_Rotate.Bounds.Contains(p) Then
            Return True
        Else
            Return False
        End If
    End Function

    ' MouseDown
    ' Capture a mouse down event
    '########################################################################################################################

    Public Function MouseDown(ByVal p As GraphicsVector2) As Boolean
        Dim n As EditNotch

        ' Hit a notch?
        n = HitNotch(p)

        If n IsNot Nothing Then

            ' Yes, begin dragging
            m_DragNotch = n
            ' Single division of width by height; the ratio is fixed for the whole drag.
            m_DragAspectRatio = m_Object.Width / m_Object.Height

            ' Begin dragging
            m_Drag.Begin(p, False)


            ' Undo
            m_Undo.Begin("Resize")
            ' Location and Dimensions are recorded before any change, so one undo step restores
            ' both.
            m_Undo.Add(m_Object, "Location")
            m_Undo.Add(m_Object, "Dimensions")


            If TypeOf (m_Object) Is LayerObject Then
                ' For a layer, each child object's location and dimensions are recorded in the
                ' same step, so undoing the resize covers them too.
                For Each o As GraphicsObject In CType(m_Object, LayerObject).Composition.Objects
                    m_Undo.Add(o, "Location")
                    m_Undo.Add(o, "Dimensions")
                Next
            End If


            ' Create destination points for alignment
            m_AlignmentDst = m_Editor.CreateAlignmentDstPoints(New GraphicsObject() {m_Object})


            ' True means the press was consumed by a resize.
            Return True

        ElseIf HitRotate(p) Then

            ' Hit rotate, start rotating
            m_RotateDrag.Begin(p, False)


            ' Undo
            m_Undo.Begin("Rotate")
            ' Rotation records the whole Transform.Rotate value, although MouseMove changes only
            ' its Z part.
            m_Undo.Add(m_Object, "Transform.Rotate")


            ' True means the press was consumed by a rotation.
            Return True
        Else


            ' Active edit object?
            If m_Object.Editing AndAlso m_Object.InputSupport() Then


                ' Hit testing?
                If m_Object.HitTest(p) Then


                    ' yes, use object to process mouse down
                    m_Object.MouseDown(p)

                    ' The object handles the press itself only when it is editing, supports input
                    ' and is under p.
                    Return True
                End If


            End If
        End If

        ' False tells the caller the press was not consumed here.
        Return False

    End Function

    ' MouseMove
    ' Handle the mouse move condition
    '#########################################################################################################################

    Public Function MouseMove(ByVal p As GraphicsVector2, ByVal shiftKey As Boolean) As Boolean
        Dim r As GraphicsCubeF
        Dim d As GraphicsVector2
        Dim s As GraphicsVector
        Dim l As GraphicsVector
        Dim n As EditNotch
        Dim a As GraphicsAlignmentMode
        Dim index As Integer
        Dim dd As Single

        ' Dragging rotate?
        If m_RotateDrag.Dragging Then

            ' Get delta
            d = m_RotateDrag.Move(p)

            ' Something changed?
            If d <> GraphicsVector2.Zero Then
                Dim rt As GraphicsVector = m_Object.Transform.Rotate
                ' The axis with the larger movement drives the rotation, taking one degree per
                ' unit of delta; d = (3, −7) gives rd = −7.
                Dim rd As Single = d.X


                ' Are we moving up/down/east/west more?
                If Math.Abs(d.Y) > Math.Abs(d.X) Then
                    ' Moving up/down more
                    rd = d.Y
                End If

                ' Update rotation
                Dim r2 As Single = GraphicsHelper.RadiansToDegrees(rt.Z)

                ' Subtracting the delta: 30 degrees with rd = −7 gives 37.
                r2 -= rd

                ' Snap?
                If shiftKey Then
                    ' Shift snaps to multiples of 45; 37 / 45 ≈ 0.82 rounds to 1, giving 45.
                    ' Math.Round rounds halves to even, so 22.5 becomes 0.
                    r2 = CSng(Math.Round(r2 / 45, 0)) * 45
                End If


                ' The angle is always kept in whole degrees, with or without snapping.
                r2 = CSng(Math.Round(r2, 0))

                ' Converted back to radians and written through a copy of the Rotate value, which
                ' is then assigned back.
                rt.Z = GraphicsHelper.DegreesToRadians(r2)
                m_Object.Transform.Rotate = rt


                ' Update UI
                m_UserInterface.OnObjectsEdited()

                ' A rotation in progress consumes the move, and the resize path below is not
                ' reached.
                Return True

            End If
        End If

        ' Dragging?
        If m_Drag.Dragging Then


            ' Compute delta X/Y resize for notch
            d = m_Drag.Move(p)

            ' A zero delta leaves the bounds untouched but still sets the cursor and consumes the
            ' move.
            If d <> GraphicsVector2.Zero Then

                ' Get bounds
                r = m_Object.GetEditBounds()

                ' Initialize new size
                l = r.Dimensions
                ' In this method l holds the size and s the location, both taken from the current
                ' edit bounds.
                s = r.Location

                ' Clear alignment mode for now
                a = GraphicsAlignmentMode.None
                ' The grabbed notch's slot selects which edges move.
                index = m_DragNotch.Index

                Select Case index
                    Case 0
                        ' Top-left corner: the origin follows the delta and the size shrinks by
                        ' the same amount, so the bottom-right corner stays put; d = (5, −3) moves
                        ' X by +5 and Y by −3, and changes width by −5 and height by +3.
                        s.X += d.X
                        s.Y += d.Y
                        l.X -= d.X
                        l.Y -= d.Y

                        If shiftKey Then
                            ' Shift sets width to height × ratio and moves X by the opposite
                            ' amount, keeping the right edge fixed; with ratio 2 and size 150 by
                            ' 90, dd = 30, so width becomes 180 and X moves left by 30.
                            dd = l.Y * m_DragAspectRatio - l.X
                            l.X += dd
                            s.X -= dd
                        End If

                        a = GraphicsAlignmentMode.TopLeftSize

                    ' Top middle moves only the top edge; the bottom stays fixed.
                    Case 1
                        s.Y += d.Y
                        l.Y -= d.Y
                        a = GraphicsAlignmentMode.TopSize

                    Case 2
                        s.Y += d.Y
                        l.Y -= d.Y
                        l.X += d.X

                        If shiftKey Then
                            ' Top-right with shift: width is derived from height, while the left
                            ' edge stays put because X never changes in this case.
                            l.X = l.Y * m_DragAspectRatio
                        End If

                        a = GraphicsAlignmentMode.TopRightSize

                    Case 3
                        ' Left middle moves only the left edge.
                        s.X += d.X
                        l.X -= d.X
                        a = GraphicsAlignmentMode.LeftSize

                    Case 4
                        ' Right middle grows or shrinks the width only.
                        l.X += d.X
                        a = GraphicsAlignmentMode.RightSize

                    Case 5
                        ' Bottom-left: the left edge moves with the delta and the bottom edge
                        ' follows d.Y; shift uses the same right-edge-preserving correction as
                        ' notch 0.
                        s.X += d.X
                        l.X -= d.X
                        l.Y += d.Y

                        If shiftKey Then
                            dd = l.Y * m_DragAspectRatio - l.X
                            l.X += dd
                            s.X -= dd
                        End If

                        a = GraphicsAlignmentMode.BottomLeftSize

                    Case 6
                        ' Bottom middle changes only the height.
                        l.Y += d.Y
                        a = GraphicsAlignmentMode.BottomSize


                    Case 7
                        ' Bottom-right grows the size by the delta with the origin fixed; shift
                        ' then derives the width from the height.
                        l.X += d.X
                        l.Y += d.Y

                        If shiftKey Then
                            l.X = l.Y * m_DragAspectRatio
                        End If

                        a = GraphicsAlignmentMode.BottomRightSize


                End Select

                l.Min(GraphicsVector.One2D)

                ' Execute resize on this object
                m_Object.EditResize(New GraphicsCubeF(s, l))


                ' Alignment locked?
                If GraphicsEditor.AlignLock Then

                    ' Align
                    m_Editor.ConfigureAlignment(New GraphicsObject() {m_Object}, m_AlignmentDst, a)

                End If

                ' Update UI
                m_UserInterface.OnObjectsEdited()
            End If

            ' Set cursor to notch cursor
            m_UserInterface.SetCursor(m_DragNotch.Cursor)

            ' While a resize drag is active every move is consumed, and the grabbed notch's cursor
            ' is kept even on a zero delta.
            Return True
        Else

            ' Get the notch that is being hoveved over
            n = HitNotch(p)

            ' Not dragging: hovering over a notch only changes the cursor.
            If n IsNot Nothing Then

                ' Hovering over a notch
                m_UserInterface.SetCursor(n.Cursor)

                Return True

            Else

                ' Active edit object?
                If m_Object.Editing AndAlso m_Object.InputSupport() Then

                    ' Hit testing?
                    If m_Object.HitTest(p) Then

                        ' yes, use object to process mouse move
                        m_Object.MouseMove(p)

                        ' Moves over an editing, input-capable object are forwarded to it.
                        Return True

                    End If


                End If

            End If
        End If

        ' False means the move was not consumed here.
        Return False

    End Function

    ' MouseUp
    ' Handle the mouse up condition
    '#######################################################################################################################

    Public Function MouseUp() As Boolean


        ' Are we dragging?
        If m_Drag.Dragging Then

            ' Stop dragging
            If m_Drag.End() Then

                ' Commit the undo
                m_Undo.Commit(False)
            End If

            ' Commit runs only when End reports true; otherwise the change set begun in MouseDown
            ' is not committed here.
            Return True
        ElseIf m_RotateDrag.Dragging Then

            ' Stop rotating
            If m_RotateDrag.End() Then
                m_Undo.Commit(False)
            End If

            ' Same handling for a rotation drag.
            Return True
        Else


            ' Active edit object?
            If m_Object.Editing AndAlso m_Object.InputSupport() Then

                ' yes, use object to process mouse up
                m_Object.MouseUp()

            End If

            ' Disable alignment
            ConfigureAlignment(False, GraphicsAlignmentMode.None, Nothing, Nothing)

            ' Any release that ends neither drag hides the guides; the Nothing match sets are
            ' never read on the disabled path.
            Return False
        End If


    End Function

    ' Render
    ' Display the user interface for this item
    '#########################################################################################################################

    Public Overrides Sub Render(ctx As GraphicsContext)
        Dim o As GraphicsObject = m_Object
        Dim r As GraphicsCubeF
        Dim lw As Single
        Dim h As Single
        Dim lsSmall As Single
        Dim ls As Single
        Dim cn As EditNotch

        ' Display edit UI for this object
        If o Is Nothing = False Then

            ' Get bounds of this object
            r = o.GetEditBounds()

            ' Resize outline
            m_Outline.Dimensions = r.Dimensions
            ' The outline takes the full edit bounds here, completing the location Compose already
            ' set.
            m_Outline.Location = r.Location
            m_Outline.Render(ctx)


            ' Size of label and font
            lw = LABEL_WIDTH * m_Scale
            h = LABEL_HEIGHT * m_Scale
            lsSmall = LABEL_FONT_SIZE_SMALL * m_Scale
            ls = LABEL_FONT_SIZE * m_Scale


            ' Resize label
            m_Label.Dimensions = New GraphicsVector(lw, h, 0)
            ' Text box equals the banner, so the centred alignments set in the constructor centre
            ' the name in it.
            m_LabelText.Dimensions = m_Label.Dimensions
            m_LabelText.Text = o.Name
            m_LabelText.WordWrapping = GraphicsWordWrapping.NoWrap

            ' Names longer than 12 characters switch to the smaller font with no wrapping; a
            ' 13-character name at scale 1 uses size 20, and a Nothing name uses the normal size.
            If o.Name IsNot Nothing AndAlso o.Name.Length > 12 Then
                m_LabelText.FontSize = lsSmall
            Else
                m_LabelText.FontSize = ls
            End If


            ' Display label
            Me.m_Label.Render(ctx)
            Me.m_LabelText.Render(ctx)


            ' Display rotate
            Me.m_Rotate.Render(ctx)


            ' Display notches
            For Each cn In m_Notches
                cn.Rectangle.Render(ctx)
            Next

            ' Display alignment
            If m_Alignment(0).Visible Then
                ' Each visible guide is invalidated for render before it is drawn, on every Render
                ' call.
                m_Alignment(0).Invalidate(InvalidatedType.Render)
                m_Alignment(0).Render(ctx)
            End If
            If m_Alignment(1).Visible Then
                m_Alignment(1).Invalidate(InvalidatedType.Render)
                m_Alignment(1).Render(ctx)
            End If

        End If


    End Sub

    ' DisableAlignment
    ' Disable the alignment UI
    '#########################################################################################################################3

    Private Sub DisableAlignment()
        ' Clearing the flag makes the next enabled ConfigureAlignment call start a new running
        ' total instead of adding to the old one.
        m_AlignmentEnabled = False

        ' Disable alignment rectangles
        m_Alignment(0).Visible = False
        m_Alignment(1).Visible = False
    End Sub

    ' SetAlignmentRectangle
    ' Set the location and size of an alignment rectangle
    '########################################################################################################################

    Private Sub SetAlignmentRectangle(r As RectangleObject, y As Boolean, pSrc As GraphicsVector2, pDst As GraphicsVector2)
        Dim l As GraphicsVector
        Dim s As GraphicsVector

        ' Both start at zero, so the components not set below stay zero.
        l = GraphicsVector.Zero
        s = GraphicsVector.Zero

        ' When y is False the guide becomes a 2-unit-wide column spanning the composition's height
        ' at pDst.X; when True it becomes a 2-unit-tall row spanning the width at pDst.Y. pSrc is
        ' not read.
        If Not y Then
            ' Alignment rectangle is horizontal
            l.X = pDst.X
            l.Y = 0
            s.Y = m_Composition.Height
            s.X = 2
        Else
            ' Alignment rectangle is vertical
            l.Y = pDst.Y
            l.X = 0
            s.X = m_Composition.Width
            s.Y = 2
        End If

        ' Location, size and visibility are applied together, and Compose and Render then draw the
        ' guide.
        r.Location = l
        r.Dimensions = s
        r.Visible = True

    End Sub

    ' ConfigureAligment
    ' Show/hide alignment rectangles
    '##########################################################################################################################

    Public Sub ConfigureAlignment(ByVal enabled As Boolean,
                                  ByVal m As GraphicsAlignmentMode,
                                  ByVal matchX As GraphicsAlignSet,
                                  ByVal matchY As GraphicsAlignSet)
        Dim p As GraphicsVector2

        If enabled Then


            ' Get total adjustment 
            p = New GraphicsVector2(matchX.Adjustment.X, matchY.Adjustment.Y)


            ' The X part comes from matchX and the Y part from matchY. The first call of a run
            ' stores it as the total, and later calls add to it; adjustments of 3 and then 2.5 on
            ' X reach 5.5, which exceeds 5.
            If Not m_AlignmentEnabled Then

                ' Initialize total adjustment 
                m_AlignmentTotalAdjustment = p

            Else


                ' Accumulate
                m_AlignmentTotalAdjustment += p

                ' Exceeded limit? 
                If Math.Abs(m_AlignmentTotalAdjustment.X) > 5 Or
                            Math.Abs(m_AlignmentTotalAdjustment.Y) > 5 Then


                    ' Disable alignment
                    DisableAlignment()


                    ' Reverse the accumulated offset
                    AlignmentAdjust(New GraphicsVector2(-m_AlignmentTotalAdjustment.X, -m_AlignmentTotalAdjustment.Y), m)


                    ' After a release the guides stay hidden and the flag is cleared, so the next
                    ' call starts a new total; the reversal just above undid the whole sum, 5.5 in
                    ' the example.
                    Exit Sub
                End If


            End If

            ' Configure rectangles for alignment
            DisableAlignment()

            ' Show green alignment boxes 
            If matchX <> GraphicsAlignSet.Zero Then
                ' An axis whose match set equals Zero gets no guide, so one, both or neither may
                ' show.
                SetAlignmentRectangle(m_Alignment(0), False, matchX.Src, matchX.Dst)
            End If

            If matchY <> GraphicsAlignSet.Zero Then
                ' The Y match is drawn with the second guide, as a full-width row.
                SetAlignmentRectangle(m_Alignment(1), True, matchY.Src, matchY.Dst)
            End If

            ' Set only after the guides are configured, so the next call accumulates onto p.
            m_AlignmentEnabled = True

            ' Adjust to align
            AlignmentAdjust(p, m)

        Else

            ' Disabled
            DisableAlignment()

        End If
    End Sub

    ' AlignmentAdjust
    ' Apply an alignment adjustment
    '#############################################################################################################################

    Private Sub AlignmentAdjust(ByVal adjustment As GraphicsVector2, ByVal m As GraphicsAlignmentMode)
        Dim l As GraphicsVector
        Dim r As GraphicsCubeF


        ' Location moves the whole object. The size modes move the same edges as the matching
        ' MouseMove notches: left and top modes shift the origin and shrink the size by the same
        ' amount, so the opposite edge stays fixed. LeftSize with X = 4 on bounds X 100, width 50
        ' gives X 104 and width 46, and the right edge stays at 150. Any other mode, including
        ' None, changes nothing.
        Select Case m

            Case GraphicsAlignmentMode.Location
                ' Adjust the location of the object
                l = m_Object.Location
                l.X += adjustment.X
                l.Y += adjustment.Y
                ' The location path adjusts the object's Location and applies it through
                ' SetEditLocation, rather than going through the edit bounds.
                m_Object.SetEditLocation(l)

            Case GraphicsAlignmentMode.RightSize
                ' Stretch right side of objects
                r = m_Object.GetEditBounds()
                r.Width += adjustment.X
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.BottomSize
                'Stretch bottom side of objects
                r = m_Object.GetEditBounds()
                r.Height += adjustment.Y
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.LeftSize
                ' X changes, make width smaller
                r = m_Object.GetEditBounds()
                r.X += adjustment.X
                r.Width -= adjustment.X
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.TopSize
                ' Y changes, make height smaller
                r = m_Object.GetEditBounds()
                r.Y += adjustment.Y
                r.Height -= adjustment.Y
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.TopLeftSize
                ' Top left corner, adjust X/Y and make size smaller
                r = m_Object.GetEditBounds()
                r.Y += adjustment.Y
                r.Height -= adjustment.Y
                r.X += adjustment.X
                r.Width -= adjustment.X
                m_Object.SetEditBounds(r)

            Case GraphicsAlignmentMode.BottomLeftSize
                ' Adjust height and X
                r = m_Object.GetEditBounds()
                r.Height += adjustment.Y
                r.X += adjustment.X
                r.Width -= adjustment.X
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.TopRightSize
                ' Adjust Y by decreasing height and adjust width
                r = m_Object.GetEditBounds()
                r.Y += adjustment.Y
                r.Height -= adjustment.Y
                r.Width += adjustment.X
                m_Object.SetEditBounds(r)


            Case GraphicsAlignmentMode.BottomRightSize
                ' Adjust both width and height
                r = m_Object.GetEditBounds()
                r.Height += adjustment.Y
                r.Width += adjustment.X
                m_Object.SetEditBounds(r)
        End Select

    End Sub

End Class
