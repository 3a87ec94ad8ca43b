Imports GraphicsEngine
Imports C1.Win.C1Ribbon

''' <summary>
''' The Format tab: location, size, rotation, radius, geometry, ticker, image, compositing,
''' bounding and anchor of the selected objects. The first object's values are shown; an edit is
''' written to every selected object that has the property, with one undo step per change.
''' </summary>
Public Class UIFormatManager
    Inherits UIManagerBase

    Private m_Tab As RibbonTab
    ''' <summary>
    ''' Maps each number box to a path of the form "Property.Component". Both reading and writing
    ''' split this path on the dot to pick the property and its component.
    ''' </summary>
    Private m_Boxes As New Dictionary(Of UIDragNumberBox, String)
    Private WithEvents m_Geometry As RibbonGallery
    Private WithEvents m_RadiusReset As RibbonButton
    Private WithEvents m_TickerType As RibbonComboBox
    Private WithEvents m_TickerSpeed As RibbonComboBox
    Private WithEvents m_TickerDirection As RibbonComboBox
    Private WithEvents m_ImageBrowse As RibbonButton
    Private WithEvents m_ImageSize As RibbonComboBox
    Private WithEvents m_Compositing As RibbonComboBox
    Private WithEvents m_BoundingSource As RibbonMenu
    Private WithEvents m_Anchor As RibbonComboBox
    Private m_Radius As RibbonGroup
    Private m_Rotate As RibbonGroup
    Private m_Ticker As RibbonGroup
    Private m_Image As RibbonGroup

    Public Sub New(tab As RibbonTab, locX As UIDragNumberBox, locY As UIDragNumberBox, locZ As UIDragNumberBox, _
                   dimW As UIDragNumberBox, dimH As UIDragNumberBox, dimD As UIDragNumberBox, _
                   galGeometry As RibbonGallery, _
                   gRadius As RibbonGroup, radX As UIDragNumberBox, radY As UIDragNumberBox, radiusReset As RibbonButton, _
                   gRotate As RibbonGroup, rotX As UIDragNumberBox, rotY As UIDragNumberBox, rotZ As UIDragNumberBox, _
                   gTicker As RibbonGroup, tickerType As RibbonComboBox, tickerSpeed As RibbonComboBox, tickerDirection As RibbonComboBox, _
                   gImage As RibbonGroup, imageBrowse As RibbonButton, imageSize As RibbonComboBox, compositing As RibbonComboBox, _
                   gGeometry As RibbonGroup, gAdvanced As RibbonGroup, _
                   gBounding As RibbonGroup, boundingSource As RibbonMenu, bX0 As UIDragNumberBox, bX1 As UIDragNumberBox, bY0 As UIDragNumberBox, bY1 As UIDragNumberBox, anchor As RibbonComboBox)
        m_Tab = tab
        m_Groups = New RibbonGroup() {gGeometry, gAdvanced, gBounding}
        ' Each box edits one component, named "Property.Component".
        Dim names As New Dictionary(Of UIDragNumberBox, String) From {
            {locX, "Location.X"}, {locY, "Location.Y"}, {locZ, "Location.Z"},
            {dimW, "Dimensions.X"}, {dimH, "Dimensions.Y"}, {dimD, "Dimensions.Z"},
            {radX, "Radius.X"}, {radY, "Radius.Y"},
            {rotX, "Transform.RotateX"}, {rotY, "Transform.RotateY"}, {rotZ, "Transform.RotateZ"},
            {bX0, "Bounding.X0"}, {bX1, "Bounding.X1"}, {bY0, "Bounding.Y0"}, {bY1, "Bounding.Y1"}}
        For Each kv In names
            m_Boxes.Add(kv.Key, kv.Value)
            AddHandler kv.Key.ValueChanged, AddressOf Box_ValueChanged
            AddHandler kv.Key.BeginChange, AddressOf Box_BeginChange
        Next
        m_Geometry = galGeometry
        m_Geometry.Items.Clear()
        ' One gallery item per geometry type, with the enum value kept in Tag so the selection
        ' handler can read it back.
        For Each g As GraphicsGeometryType In [Enum].GetValues(GetType(GraphicsGeometryType))
            m_Geometry.Items.Add(g.ToString()).Tag = g
        Next
        m_Radius = gRadius
        m_RadiusReset = radiusReset
        m_Rotate = gRotate
        m_Ticker = gTicker
        m_TickerType = tickerType
        m_TickerSpeed = tickerSpeed
        m_TickerDirection = tickerDirection
        ' Preset speeds only; the combo's text is parsed when committed, so other values can be
        ' typed too.
        For Each s As Integer In New Integer() {1, 2, 3, 4, 5, 6, 8, 10}
            m_TickerSpeed.Items.Add(s.ToString())
        Next
        m_Image = gImage
        m_ImageBrowse = imageBrowse
        m_ImageSize = imageSize
        m_Compositing = compositing
        m_BoundingSource = boundingSource
        m_Anchor = anchor
        UpdateUI()
    End Sub

    Public Sub OnObjectsEdited()
        UpdateUI()
    End Sub

    ''' <summary>
    ''' For example, "Transform.RotateX" splits into "Transform" and "RotateX", and CallByName reads
    ''' RotateX late-bound from o.Transform. Objects without a radius give Nothing for any Radius
    ''' path. Any property name not listed falls through to the bounding padding.
    ''' </summary>
    Private Shared Function GetComponent(o As GraphicsObject, path As String) As Object
        Dim p() As String = path.Split("."c)
        Select Case p(0)
            Case "Location" : Return CallByName(o.Location, p(1), CallType.Get)
            Case "Dimensions" : Return CallByName(o.Dimensions, p(1), CallType.Get)
            Case "Radius" : Return If(TypeOf o Is RadiusObjectBase, CallByName(DirectCast(o, RadiusObjectBase).Radius, p(1), CallType.Get), Nothing)
            Case "Transform" : Return CallByName(o.Transform, p(1), CallType.Get)
            Case Else : Return CallByName(o.Bounding.Padding, p(1), CallType.Get)
        End Select
    End Function

    ''' <summary>
    ''' Writes one component; value types are read, changed and written back whole.
    ''' </summary>
    Private Shared Sub SetComponent(o As GraphicsObject, path As String, v As Single)
        Dim p() As String = path.Split("."c)
        Select Case p(0)
            Case "Location"
                Dim l As GraphicsVector = o.Location
                Select Case p(1)
                    Case "X" : l.X = v
                    Case "Y" : l.Y = v
                    Case Else : l.Z = v
                End Select
                o.Location = l
            Case "Dimensions"
                Dim d As GraphicsVector = o.Dimensions
                Select Case p(1)
                    Case "X" : d.X = v
                    Case "Y" : d.Y = v
                    Case Else : d.Z = v
                End Select
                o.Dimensions = d
            Case "Radius"
                If TypeOf o Is RadiusObjectBase Then
                    ' "X" sets RadiusX and any other component sets RadiusY. Objects without a
                    ' radius are skipped, so in a mixed selection only the radius objects change.
                    If p(1) = "X" Then DirectCast(o, RadiusObjectBase).RadiusX = v Else DirectCast(o, RadiusObjectBase).RadiusY = v
                End If
            Case "Transform"
                CallByName(o.Transform, p(1), CallType.Let, v)
            Case Else
                Dim r As GraphicsRange = o.Bounding.Padding
                Select Case p(1)
                    Case "X0" : r.X0 = v
                    Case "X1" : r.X1 = v
                    Case "Y0" : r.Y0 = v
                    Case Else : r.Y1 = v
                End Select
                o.Bounding.Padding = r
        End Select
    End Sub

    ''' <summary>
    ''' Shows the first selected object's values. The change handlers return while Updating is set,
    ''' so the values written into boxes and combos here are not sent back to the objects.
    ''' </summary>
    Protected Overrides Sub UpdateUI()
        BeginUpdate()
        Dim o As GraphicsObject = GetFirstObject()
        ' With nothing selected, the whole tab is disabled and the controls keep their last
        ' values.
        m_Tab.Enabled = o IsNot Nothing
        If o IsNot Nothing Then
            For Each kv In m_Boxes
                Dim v As Object = GetComponent(o, kv.Value)
                ' A Nothing component, such as Radius on an object without one, leaves that box
                ' showing its previous value.
                If v IsNot Nothing Then kv.Key.Value = v
            Next
            m_Radius.Enabled = TypeOf o Is RadiusObjectBase
            m_Ticker.Enabled = TypeOf o Is TickerObject
            m_Image.Enabled = TypeOf o Is ImageObject
            If TypeOf o Is TickerObject Then
                Dim t As TickerObject = o
                UIHelper.FillComboFromEnum(m_TickerType, t.Type, t.Type)
                UIHelper.FillComboFromEnum(m_TickerDirection, t.Direction, t.Direction)
                m_TickerSpeed.Text = t.Speed.ToString()
            End If
            If TypeOf o Is ImageObject Then UIHelper.FillComboFromEnum(m_ImageSize, DirectCast(o, ImageObject).SizeMode, DirectCast(o, ImageObject).SizeMode)
            UIHelper.FillComboFromEnum(m_Compositing, o.CompositingMode, o.CompositingMode)
            UIHelper.FillComboFromEnum(m_Anchor, o.Anchor, o.Anchor)
            ' Picks the gallery item by the numeric value of the geometry type.
            m_Geometry.SelectedIndex = CInt(o.Geometry.Type)
            ' An empty bounding source is shown as NONE_VALUE; BoundingSource_Click maps that
            ' choice back to an empty name.
            m_BoundingSource.Text = If(String.IsNullOrEmpty(o.Bounding.Object), NONE_VALUE, o.Bounding.Object)
        End If
        EndUpdate()
    End Sub

    Private Sub Box_BeginChange(sender As Object, e As EventArgs)
        ' The undo step is recorded once when a drag starts, named by the property part, e.g.
        ' "Location". The many ValueChanged events during the drag then add no steps of their own.
        AddUndo("Format", m_Boxes(sender).Split("."c)(0), False)
    End Sub

    Private Sub Box_ValueChanged(sender As Object, e As EventArgs)
        If Updating Then Return
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        For Each o As GraphicsObject In oo
            ' Every selected object gets the same single component, and its other components keep
            ' their own values. For two objects at X = 10 and X = 50, setting the box to 30 moves
            ' both to X = 30 while each keeps its Y.
            SetComponent(o, m_Boxes(sender), DirectCast(sender, UIDragNumberBox).Value)
        Next
    End Sub

    ''' <summary>
    ''' Applies a change to every selected object of type T inside one undo step.
    ''' </summary>
    Private Sub Apply(Of T As GraphicsObject)(description As String, a As Action(Of T))
        If Updating Then Return
        Dim oo() As GraphicsObject = GetAllObjects()
        If oo Is Nothing Then Return
        ' Every change the action makes across the selection falls inside this one Using block, so
        ' it becomes a single undo entry. Objects that are not of type T are left out.
        Using CreateUndoXMLMulti(description)
            For Each o As GraphicsObject In oo
                If TypeOf o Is T Then a(o)
            Next
        End Using
    End Sub

    Private Sub m_Geometry_SelectedIndexChanged(sender As Object, e As EventArgs) Handles m_Geometry.SelectedIndexChanged
        ' No selection means there is no Tag to read, so nothing is applied.
        If m_Geometry.SelectedItem Is Nothing Then Return
        Apply(Of GraphicsObject)("Geometry", Sub(o) o.Geometry.Type = m_Geometry.SelectedItem.Tag)
    End Sub

    Private Sub m_RadiusReset_Click(sender As Object, e As EventArgs) Handles m_RadiusReset.Click
        Apply(Of RadiusObjectBase)("Radius", Sub(o) o.Radius = GraphicsVector2.Zero)
        ' The reset happens on the objects rather than through the boxes, so the boxes are
        ' refreshed here.
        UpdateUI()
    End Sub

    Private Sub m_TickerType_ChangeCommitted(sender As Object, e As EventArgs) Handles m_TickerType.ChangeCommitted
        ' If the combo text names no enum value, GetEnumFromCombo returns each object's current
        ' type, so that object is left as it was.
        Apply(Of TickerObject)("Ticker Type", Sub(o) o.Type = UIHelper.GetEnumFromCombo(m_TickerType, o.Type))
    End Sub

    Private Sub m_TickerDirection_ChangeCommitted(sender As Object, e As EventArgs) Handles m_TickerDirection.ChangeCommitted
        Apply(Of TickerObject)("Ticker Direction", Sub(o) o.Direction = UIHelper.GetEnumFromCombo(m_TickerDirection, o.Direction))
    End Sub

    Private Sub m_TickerSpeed_ChangeCommitted(sender As Object, e As EventArgs) Handles m_TickerSpeed.ChangeCommitted
        Dim v As Single
        ' Text that does not parse as a Single applies nothing and records no undo step. For
        ' example, "2.5" sets every selected ticker to 2.5, while "fast" does nothing.
        If Single.TryParse(m_TickerSpeed.Text, v) Then Apply(Of TickerObject)("Ticker Speed", Sub(o) o.Speed = v)
    End Sub

    Private Sub m_ImageBrowse_Click(sender As Object, e As EventArgs) Handles m_ImageBrowse.Click
        ' Only the first selected object is browsed for, and only if it is an image object.
        Dim o As ImageObject = TryCast(GetFirstObject(), ImageObject)
        If o Is Nothing Then Return
        Dim b As GraphicsBitmap = o.Bitmap
        AddUndo("Image", "Bitmap", True)
        ' The current bitmap is passed to BrowseBitmap and is stored back only when BrowseBitmap
        ' returns True.
        If D2DEngine.UIGraphicsHelper.BrowseBitmap(o.OwnerComposition, b) Then o.Bitmap = b
    End Sub

    Private Sub m_ImageSize_ChangeCommitted(sender As Object, e As EventArgs) Handles m_ImageSize.ChangeCommitted
        Apply(Of ImageObject)("Image Size", Sub(o) o.SizeMode = UIHelper.GetEnumFromCombo(m_ImageSize, o.SizeMode))
    End Sub

    Private Sub m_Compositing_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Compositing.ChangeCommitted
        Apply(Of GraphicsObject)("Compositing", Sub(o) o.CompositingMode = UIHelper.GetEnumFromCombo(m_Compositing, o.CompositingMode))
    End Sub

    Private Sub m_Anchor_ChangeCommitted(sender As Object, e As EventArgs) Handles m_Anchor.ChangeCommitted
        Apply(Of GraphicsObject)("Anchor", Sub(o) o.Anchor = UIHelper.GetEnumFromCombo(m_Anchor, o.Anchor))
    End Sub

    Private Sub m_BoundingSource_DropDown(sender As Object, e As EventArgs) Handles m_BoundingSource.DropDown
        ' The menu is rebuilt on every drop-down, so it lists the composition's objects as they
        ' are at that moment.
        FillObjectMenu(m_BoundingSource, AddressOf BoundingSource_Click)
    End Sub

    Private Sub BoundingSource_Click(sender As Object, e As EventArgs)
        Dim name As String = DirectCast(sender, RibbonItem).Text
        ' Choosing NONE_VALUE clears the bounding source by storing an empty name.
        If name = NONE_VALUE Then name = ""
        Apply(Of GraphicsObject)("Bounding", Sub(o) o.Bounding.Object = name)
        UpdateUI()
    End Sub

End Class
