' Provides the abstract base for drawable objects in a composition, keeping every editable value
' as a named property and turning property changes into invalidation levels. Rendering runs in two
' stages: Render redraws the object's own surface through OnRender when a Render-level
' invalidation is pending, then OnRenderEffects chains the object's effects into a separate
' compose surface and records how far that output extends beyond the object. Compose later draws
' the effects output, or the plain surface when there are no effects, as a model with the object's
' mask, crop, transform, perspective and opacity. Location holds the anchor point, and the
' conversion helpers translate between it and the top-left corner used for bounds and editing.
' Cloning and persistence go through XML, and animations travel with the XML only when all
' IncludeAll flags are set.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Public MustInherit Class GraphicsObject
    Inherits GraphicsCompositionProperties
    Implements ICloneable
    Implements IGraphicsTask
    Implements IGraphicsObject

    ''' <summary>
    ''' The object's own render target, sized RenderWidth by RenderHeight in CreateSurface;
    ''' subclasses draw into it in OnRender.
    ''' </summary>
    Protected m_Surface As GraphicsSurface

#Region "Property names"

    ''' <summary>
    ''' Keys under which each value is stored in the property bag; OnPropertyChanged compares
    ''' against these same strings, so a renamed key changes both storage and invalidation
    ''' behaviour.
    ''' </summary>
    Public Const NAME_PROPERTY As String = "Name"
    Public Const OPACITY_PROPERTY As String = "Opacity"
    Public Const DIMENSIONS_PROPERTY As String = "Dimensions"
    Public Const LOCATION_PROPERTY As String = "Location"
    Public Const VISIBLE_PROPERTY As String = "Visible"
    Public Const LOCKED_PROPERTY As String = "Locked"
    Public Const ANCHOR_PROPERTY As String = "Anchor"
    Public Const MAXIMUM_NAME_LENGTH As Integer = 15

    Public Const PERSPECTIVE_PROPERTY As String = "Perspective"
    Public Const TRANSFORM_PROPERTY As String = "Transform"
    Public Const GEOMETRY_PROPERTY As String = "Geometry"
    Public Const COMPOSITING_MODE_PROPERTY As String = "CompositingMode"
    Public Const EFFECTS_PROPERTY As String = "Effects"
    Public Const CROP_PROPERTY As String = "Crop"

    Public Const MASK_PROPERTY As String = "Mask"
    Public Const BOUNDING_PROPERTY As String = "Bounding"
    Public Const DATA_FLAGS_PROPERTY As String = "DataFlags"

#End Region

    ''' <summary>
    ''' Starts at Render so the first call to Render creates the surface and draws without any
    ''' earlier Invalidate.
    ''' </summary>
    Private m_Invalidated As InvalidatedType = InvalidatedType.Render
    Private m_ReplaceSurface As GraphicsSurface
    Private m_ShadowSurface As GraphicsSurface
    ''' <summary>
    ''' Holds the output of the effects graph when effects exist; GetComposeSurface prefers it over
    ''' m_Surface.
    ''' </summary>
    Private m_ComposeSurface As GraphicsSurface

    ''' <summary>
    ''' Position and size of the effects output relative to the plain render, set in
    ''' EffectsGraph.Render and reset in OnRenderEffects; they enlarge DisplayBounds and the
    ''' rectangle drawn in OnCompose.
    ''' </summary>
    Private m_ComposeLocationOffset As GraphicsVector
    Private m_ComposeDimensionsOffset As GraphicsVector

    ''' <summary>
    ''' Cached copy of the Visible property, updated in OnPropertyChanged, which Render, Compose and
    ''' the mask loop read instead of the property.
    ''' </summary>
    Private m_Visible As Boolean = True
    Private m_Editing As Boolean = False
    ''' <summary>
    ''' True while this object is drawn into another object's mask, which makes OnCompose write to
    ''' the mask buffer instead of applying its own mask.
    ''' </summary>
    Private m_Masking As Boolean = False

    Protected WithEvents m_Data As GraphicsDataImpl

    ReadOnly Property Invalidated() As InvalidatedType
        Get
            Return m_Invalidated
        End Get
    End Property

    ''' <summary>
    ''' BeginMasking and EndMasking bracket a Compose call made by the masked object in OnCompose.
    ''' </summary>
    Public Sub BeginMasking()
        m_Masking = True
    End Sub

    Public Sub EndMasking()
        m_Masking = False
    End Sub

    ReadOnly Property OwnerComposition() As GraphicsCompositionBase
        Get
            Return m_Composition
        End Get
    End Property

    ''' <summary>
    ''' Makes the point relative to the top-left of the edit bounds; with bounds at (50,30), the
    ''' point (60,40) becomes (10,10). Always reports success here.
    ''' </summary>
    Public Overridable Function ConvertPoint(ByRef v As GraphicsVector2) As Boolean
        Dim b As GraphicsCubeF = GetEditBounds()
        v.X -= b.X
        v.Y -= b.Y
        Return True
    End Function

    ''' <summary>
    ''' A pending Render level is never lowered: the new level is stored only when the current one
    ''' is not already Render, so Invalidate(Composition) after a size change keeps the full redraw.
    ''' The composition then receives the stored level, which may differ from the argument.
    ''' </summary>
    Public Sub Invalidate(Optional ByVal t As InvalidatedType = InvalidatedType.Render)
        If m_Invalidated <> InvalidatedType.Render Then
            m_Invalidated = t
        End If
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Dim c As GraphicsCompositionRenderBase = DirectCast(m_Composition, GraphicsCompositionRenderBase)
            c.ObjectInvalidated(Me, New InvalidatedEventArgs(m_Invalidated))
        End If
    End Sub

    ''' <summary>
    ''' Reads the live property value; the IGraphicsObject.Visible implementation below reads
    ''' StaticValue instead.
    ''' </summary>
    <Category("Appearance")> _
    Public Property Visible() As Boolean
        Get
            Return CBool(GetProperty(VISIBLE_PROPERTY).Value)
        End Get
        Set(ByVal value As Boolean)
            GetProperty(VISIBLE_PROPERTY).Value = value
        End Set
    End Property

    'Opacity property
    <Category("Appearance")> _
    Public Property Opacity() As Single
        Get
            Return GetPropertySingle(OPACITY_PROPERTY)
        End Get
        Set(ByVal Value As Single)
            SetPropertySingle(OPACITY_PROPERTY, Value)
        End Set
    End Property

    <Category("Appearance")> _
    Public Property Perspective() As GraphicsPerspective
        Get
            Return CType(GetProperty(PERSPECTIVE_PROPERTY).Value, GraphicsPerspective)
        End Get
        Set(ByVal p As GraphicsPerspective)
            GetProperty(PERSPECTIVE_PROPERTY).Value = p
        End Set
    End Property

    <Category("Appearance")> _
    Public Property Effects() As GraphicsPropertiesList
        Get
            Return DirectCast(GetProperty(EFFECTS_PROPERTY).Value, GraphicsPropertiesList)
        End Get
        Set(ByVal l As GraphicsPropertiesList)
            GetProperty(EFFECTS_PROPERTY).Value = l
        End Set
    End Property

    ''' <summary>
    ''' Called from the constructor, so an override runs before the derived class's own field
    ''' initializers and constructor body and must not depend on them.
    ''' </summary>
    Protected Overridable Function GetDefaultLockedValue() As Boolean
        Return False
    End Function

    Public Overridable Sub Create()
    End Sub

    ''' <summary>
    ''' Registers every property with its default before any other member can read it, since all the
    ''' accessors below look values up by name. Name starts as the type name plus "1"; the
    ''' uniqueness rules in OnPropertyChanged and the Name setter handle clashes.
    ''' </summary>
    Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        AddProperty(NAME_PROPERTY, GetType(String))
        GetProperty(NAME_PROPERTY).Value = m_TypeName & "1"
        AddProperty(VISIBLE_PROPERTY, True)
        AddProperty(OPACITY_PROPERTY, 1.0F)
        AddProperty(DIMENSIONS_PROPERTY, New GraphicsVector(100, 100, 0))
        AddProperty(LOCATION_PROPERTY, New GraphicsVector(0, 0, 0))
        AddProperty(PERSPECTIVE_PROPERTY, GraphicsPerspective.Offset)
        AddProperty(TRANSFORM_PROPERTY, New GraphicsTransform(c))
        AddProperty(GEOMETRY_PROPERTY, New GraphicsGeometry(c))
        AddProperty(EFFECTS_PROPERTY, New GraphicsPropertiesList())
        AddProperty(COMPOSITING_MODE_PROPERTY, GraphicsCompositingMode.Blend)
        AddProperty(LOCKED_PROPERTY, GetDefaultLockedValue())
        AddProperty(MASK_PROPERTY, New GraphicsMask(c))
        AddProperty(BOUNDING_PROPERTY, New GraphicsBounding(c))
        AddProperty(CROP_PROPERTY, New GraphicsCrop())
        AddProperty(DATA_FLAGS_PROPERTY, GraphicsDataFlags.None)
        AddProperty(ANCHOR_PROPERTY, GraphicsAnchor.TopLeft)
    End Sub

    Public Property DataFlags() As GraphicsDataFlags
        Get
            Return CType(GetProperty(DATA_FLAGS_PROPERTY).Value, GraphicsDataFlags)
        End Get
        Set(v As GraphicsDataFlags)
            GetProperty(DATA_FLAGS_PROPERTY).Value = v
        End Set
    End Property

    Public Property Mask() As GraphicsMask
        Get
            Return DirectCast(GetProperty(MASK_PROPERTY).Value, GraphicsMask)
        End Get
        Set(v As GraphicsMask)
            GetProperty(MASK_PROPERTY).Value = v
        End Set
    End Property

    Public Property Bounding() As GraphicsBounding
        Get
            Return DirectCast(GetProperty(BOUNDING_PROPERTY).Value, GraphicsBounding)
        End Get
        Set(v As GraphicsBounding)
            GetProperty(BOUNDING_PROPERTY).Value = v
        End Set
    End Property

    Public Property Crop() As GraphicsCrop
        Get
            Return DirectCast(GetProperty(CROP_PROPERTY).Value, GraphicsCrop)
        End Get
        Set(v As GraphicsCrop)
            GetProperty(CROP_PROPERTY).Value = v
        End Set
    End Property

    <Category("Rendering")> _
    Public Property CompositingMode() As GraphicsCompositingMode
        Get
            Return CType(GetProperty(COMPOSITING_MODE_PROPERTY).Value, GraphicsCompositingMode)
        End Get
        Set(v As GraphicsCompositingMode)
            GetProperty(COMPOSITING_MODE_PROPERTY).Value = v
        End Set
    End Property

    <Category("Rendering")> _
    Public Property Geometry() As GraphicsGeometry
        Get
            Return DirectCast(GetProperty(GEOMETRY_PROPERTY).Value, GraphicsGeometry)
        End Get
        Set(g As GraphicsGeometry)
            GetProperty(GEOMETRY_PROPERTY).Value = g
        End Set
    End Property

    ''' <summary>
    ''' Releases every owned surface and the effects graph's surfaces and effects before the base
    ''' class cleans up; each field is set to Nothing so a repeated call does nothing.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        If m_Surface IsNot Nothing Then
            m_Surface.Dispose()
            m_Surface = Nothing
        End If
        If m_ReplaceSurface IsNot Nothing Then
            m_ReplaceSurface.Dispose()
            m_ReplaceSurface = Nothing
        End If
        If m_ShadowSurface IsNot Nothing Then
            m_ShadowSurface.Dispose()
            m_ShadowSurface = Nothing
        End If
        If m_ComposeSurface IsNot Nothing Then
            m_ComposeSurface.Dispose()
            m_ComposeSurface = Nothing
        End If
        If m_EffectsGraph IsNot Nothing Then
            m_EffectsGraph.Clear()
            m_EffectsGraph = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overridable Sub BeginEdit(ByVal v As GraphicsVector2)
        m_Editing = True
    End Sub

    Public Overridable Sub EndEdit()
        m_Editing = False
    End Sub

    ReadOnly Property Editing() As Boolean
        Get
            Return m_Editing
        End Get
    End Property

    Public Overridable Function InputSupport() As Boolean
        Return False
    End Function

    Public Overridable Sub MouseDown(ByVal p As GraphicsVector2)
    End Sub

    Public Overridable Sub MouseMove(ByVal p As GraphicsVector2)
    End Sub

    Public Overridable Sub MouseUp()
    End Sub

    Public Overridable Sub KeyPress(ByVal key As Char)
    End Sub

    Public Overridable Sub CommandPress(ByVal a As GraphicsCommandKey)
    End Sub

    ''' <summary>
    ''' Hidden objects are never hit; otherwise the test uses GetEditBounds, the static top-left
    ''' box.
    ''' </summary>
    Public Overridable Function HitTest(ByVal p As GraphicsVector2) As Boolean
        If Visible Then
            If GetEditBounds().Contains(p) Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Overridable Function GetEditBounds() As GraphicsCubeF
        ' Uses the StaticValue of location and dimensions through RenderLocationStatic, so the box
        ' is already converted from anchor point to top-left corner.
        Return New GraphicsCubeF(RenderLocationStatic, CType(GetProperty(DIMENSIONS_PROPERTY).StaticValue, GraphicsVector))
    End Function

    ''' <summary>
    ''' The incoming box is in top-left form; ConvertFromAnchored turns it back into an anchor
    ''' point. With a MiddleCenter anchor, location (40,20) and size (100,60) store Location
    ''' (90,50). Locked objects ignore the call.
    ''' </summary>
    Public Overridable Sub SetEditBounds(ByVal c As GraphicsCubeF)
        If Not Locked Then
            Dim l As GraphicsVector = c.Location
            Dim d As GraphicsVector = c.Dimensions
            ConvertFromAnchored(l, d, RenderAnchor)
            Location = l
            Dimensions = d
        End If
    End Sub

    ''' <summary>
    ''' Resizing from the editor goes through SetEditBounds, which applies the same anchor
    ''' conversion and lock check.
    ''' </summary>
    Public Overridable Sub EditResize(ByVal c As GraphicsCubeF)
        If Not Locked Then
            SetEditBounds(c)
        End If
    End Sub

    ''' <summary>
    ''' The value is stored as the anchor point with no conversion, unlike SetEditBounds.
    ''' </summary>
    Public Overridable Sub SetEditLocation(ByVal c As GraphicsVector)
        If Not Locked Then
            Location = c
        End If
    End Sub

    Public Property Locked() As Boolean
        Get
            Return CBool(GetProperty(LOCKED_PROPERTY).Value)
        End Get
        Set(v As Boolean)
            GetProperty(LOCKED_PROPERTY).Value = v
        End Set
    End Property

    ''' <summary>
    ''' Chooses how much redrawing a change needs: everything defaults to Composition (reposition
    ''' only), while Dimensions, Bounding and Effects need Render because the surface or effects
    ''' output changes. Transform stays at Composition. The level goes to Invalidate before the base
    ''' class and the composition hear about the change.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        Dim t As InvalidatedType = InvalidatedType.Composition
        Dim p As GraphicsProperty = e.Property
        If p.Name = DIMENSIONS_PROPERTY Then
            t = InvalidatedType.Render
        ElseIf p.Name = BOUNDING_PROPERTY Then
            t = InvalidatedType.Render
        ElseIf p.Name = TRANSFORM_PROPERTY Then
        ElseIf p.Name = EFFECTS_PROPERTY Then
            ' Forces the effects graph to rebuild on the next render so added, removed or
            ' reordered effects take effect.
            m_EffectsGraph.Invalidate()
            t = InvalidatedType.Render
        ElseIf p.Name = VISIBLE_PROPERTY Then
            ' Hiding needs only recomposition, since Render and Compose skip hidden objects;
            ' showing requires a redraw because the surface may be out of date.
            m_Visible = CBool(p.Value)
            If (m_Visible) Then
                t = InvalidatedType.Render
            End If
        ElseIf p.Name = NAME_PROPERTY Then
            If Not m_Composition Is Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
                Dim renderComposition As GraphicsCompositionRenderBase = DirectCast(m_Composition, GraphicsCompositionRenderBase)
                ' An empty name is replaced by a unique name made from the type name, and a
                ' duplicate by a unique variant of itself, so a name set directly on the property
                ' never clashes. The Name setter throws instead.
                If String.IsNullOrEmpty(CStr(p.Value)) Then
                    p.SetValue(renderComposition.CreateUniqueName(m_TypeName, Me), Nothing, True)
                ElseIf Not renderComposition.CheckUniqueName(CStr(p.Value), Me) Then
                    p.SetValue(renderComposition.CreateUniqueName(CStr(p.Value), Me), Nothing, True)
                End If
            End If
        ElseIf p.Name = DATA_FLAGS_PROPERTY AndAlso m_Data IsNot Nothing Then
            m_Data.SetFlags()
        End If
        Invalidate(t)
        MyBase.OnPropertyChanged(e)
        OnObjectPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnProcessData(ByVal i() As IGraphicsDataItem)
    End Sub

    ''' <summary>
    ''' Stores the flags as the property's default value, creates the data helper on the first call
    ''' and only refreshes its flags on later calls.
    ''' </summary>
    Protected Sub CreateData(ByVal f As GraphicsDataFlags)
        Dim p As GraphicsProperty = GetProperty(DATA_FLAGS_PROPERTY)
        p.Value = f
        p.SetAsDefault()
        If m_Data Is Nothing Then
            m_Data = New GraphicsDataImpl(Me)
        Else
            m_Data.SetFlags()
        End If
    End Sub

    ''' <summary>
    ''' Forwards the change to the composition only when it is a render composition; otherwise it is
    ''' dropped.
    ''' </summary>
    Private Sub OnObjectPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Dim renderComposition As GraphicsCompositionRenderBase = DirectCast(m_Composition, GraphicsCompositionRenderBase)
            renderComposition.OnObjectPropertyChanged(Me, e)
        End If
    End Sub

    <Browsable(False)> _
    Public Property Dimensions() As GraphicsVector Implements IGraphicsObject.Dimensions
        Get
            Return GetPropertVector(DIMENSIONS_PROPERTY)
        End Get
        Set(ByVal Value As GraphicsVector)
            SetPropertyVector(DIMENSIONS_PROPERTY, Value)
        End Set
    End Property

    <Browsable(False)> _
    Public Property Location() As GraphicsVector Implements IGraphicsObject.Location
        Get
            Return GetPropertVector(LOCATION_PROPERTY)
        End Get
        Set(ByVal Value As GraphicsVector)
            SetPropertyVector(LOCATION_PROPERTY, Value)
        End Set
    End Property

    ''' <summary>
    ''' Converts the stored anchor point to the top-left corner using the live values;
    ''' RenderLocationStatic does the same with StaticValue.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property RenderLocation() As GraphicsVector
        Get
            Dim l As GraphicsVector = CType(GetProperty(LOCATION_PROPERTY).Value, GraphicsVector)
            Dim d As GraphicsVector = CType(GetProperty(DIMENSIONS_PROPERTY).Value, GraphicsVector)
            ConvertToAnchored(l, d, RenderAnchor)
            Return l
        End Get
    End Property

    <Browsable(False)> _
    Public ReadOnly Property RenderLocationStatic() As GraphicsVector
        Get
            Dim l As GraphicsVector = CType(GetProperty(LOCATION_PROPERTY).StaticValue, GraphicsVector)
            Dim d As GraphicsVector = CType(GetProperty(DIMENSIONS_PROPERTY).StaticValue, GraphicsVector)
            ConvertToAnchored(l, d, RenderAnchor)
            Return l
        End Get
    End Property

    <Browsable(False)> _
    Public Property Anchor() As GraphicsAnchor
        Get
            Return CType(GetProperty(ANCHOR_PROPERTY).Value, GraphicsAnchor)
        End Get
        Set(a As GraphicsAnchor)
            GetProperty(ANCHOR_PROPERTY).Value = a
        End Set
    End Property

    ''' <summary>
    ''' An object bound to another object uses that object's anchor, so both share the same
    ''' reference point; without a bound object it uses its own Anchor.
    ''' </summary>
    ReadOnly Property RenderAnchor() As GraphicsAnchor
        Get
            Dim b As GraphicsBounding = Bounding
            If b IsNot Nothing Then
                Dim o As GraphicsObject = b.CurrentObject
                If o IsNot Nothing Then
                    Return o.Anchor
                End If
            End If
            Return Anchor
        End Get
    End Property

    <Category(" ")> _
    Public Property Name() As String
        Get
            Return CStr(GetProperty(NAME_PROPERTY).Value)
        End Get
        Set(ByVal value As String)
            ' Setting the same name is a no-op; a name used by another object raises
            ' GraphicsException. The cast requires the owner to be a render composition.
            Dim renderComposition As GraphicsCompositionRenderBase = DirectCast(m_Composition, GraphicsCompositionRenderBase)
            Dim p As GraphicsProperty = GetProperty(NAME_PROPERTY)
            If p.Value <> value Then
                If Not renderComposition.CheckUniqueName(value, Me) Then
                    Throw New GraphicsException("Object already exists with name """ & value & """")
                End If
                p.Value = value
            End If
        End Set
    End Property

    <Category("Layout")> _
    Public Property Width() As Single
        Get
            Return GetPropertVector(DIMENSIONS_PROPERTY).X
        End Get
        Set(ByVal Value As Single)
            ' Reads the whole vector, changes one component and writes it back, so each of these
            ' setters raises a single Dimensions or Location change.
            Dim v As GraphicsVector = GetPropertVector(DIMENSIONS_PROPERTY)
            v.X = Value
            SetPropertyVector(DIMENSIONS_PROPERTY, v)
        End Set
    End Property

    <Category("Layout")> _
    Public Property Height() As Single
        Get
            Return GetPropertVector(DIMENSIONS_PROPERTY).Y
        End Get
        Set(ByVal Value As Single)
            Dim v As GraphicsVector = GetPropertVector(DIMENSIONS_PROPERTY)
            v.Y = Value
            SetPropertyVector(DIMENSIONS_PROPERTY, v)
        End Set
    End Property

    <Category("Layout")> _
    Public Property Depth() As Single
        Get
            Return GetPropertVector(DIMENSIONS_PROPERTY).Z
        End Get
        Set(ByVal Value As Single)
            Dim v As GraphicsVector = GetPropertVector(DIMENSIONS_PROPERTY)
            v.Z = Value
            SetPropertyVector(DIMENSIONS_PROPERTY, v)
        End Set
    End Property

    <Category("Layout")> _
    Public Property X() As Single
        Get
            Return GetPropertVector(LOCATION_PROPERTY).X
        End Get
        Set(ByVal Value As Single)
            Dim v As GraphicsVector = GetPropertVector(LOCATION_PROPERTY)
            v.X = Value
            SetPropertyVector(LOCATION_PROPERTY, v)
        End Set
    End Property

    <Category("Layout")> _
    Public Property Y() As Single
        Get
            Return GetPropertVector(LOCATION_PROPERTY).Y
        End Get
        Set(ByVal Value As Single)
            Dim v As GraphicsVector = GetPropertVector(LOCATION_PROPERTY)
            v.Y = Value
            SetPropertyVector(LOCATION_PROPERTY, v)
        End Set
    End Property

    <Category("Layout")> _
    Public Property Z() As Single
        Get
            Return GetPropertVector(LOCATION_PROPERTY).Z
        End Get
        Set(ByVal Value As Single)
            Dim v As GraphicsVector = GetPropertVector(LOCATION_PROPERTY)
            v.Z = Value
            SetPropertyVector(LOCATION_PROPERTY, v)
        End Set
    End Property

    ''' <summary>
    ''' Drops Z; the rectangle is the top-left corner from RenderLocation with width and height from
    ''' Dimensions.
    ''' </summary>
    Public ReadOnly Property Bounds() As GraphicsRectangleF
        Get
            Dim v1 As GraphicsVector = RenderLocation
            Dim v2 As GraphicsVector = Dimensions
            Return New GraphicsRectangleF(v1.X, v1.Y, v2.X, v2.Y)
        End Get
    End Property

    ''' <summary>
    ''' Moves this object's bounds into the coordinate space of o's composition. Non-layer objects
    ''' are offset by the Location of their composition's owner, and the shift is applied only when
    ''' the two owners differ. With my owner at (100,50) and the other at (20,10), bounds at (5,5)
    ''' become (85,45).
    ''' </summary>
    Public Function GetRelativeBounds(ByVal o As GraphicsObject) As GraphicsRectangleF
        Dim objectBounds As GraphicsRectangleF = Bounds

        Dim myComposition As GraphicsCompositionRenderBase = DirectCast(Me.OwnerComposition, GraphicsCompositionRenderBase)
        Dim otherComposition As GraphicsCompositionRenderBase = DirectCast(o.OwnerComposition, GraphicsCompositionRenderBase)

        If myComposition IsNot Nothing And otherComposition IsNot Nothing Then
            Dim myOwner As GraphicsObject = Nothing
            Dim otherOwner As GraphicsObject = Nothing
            Dim myOffset As GraphicsVector = Nothing
            Dim otherOffset As GraphicsVector = Nothing

            If TypeOf Me IsNot LayerObject Then
                myOwner = myComposition.GetOwner()
                myOffset = myOwner.Location
            End If
            If TypeOf o IsNot LayerObject Then
                otherOwner = otherComposition.GetOwner()
                otherOffset = otherOwner.Location
            End If

            If Not Object.ReferenceEquals(myOwner, otherOwner) Then
                objectBounds.X += myOffset.X
                objectBounds.Y += myOffset.Y

                objectBounds.X -= otherOffset.X
                objectBounds.Y -= otherOffset.Y
            End If
        End If

        Return objectBounds
    End Function

    ''' <summary>
    ''' Bounds widened by the effects output, e.g. a 100x100 object whose effects extend 5 pixels on
    ''' each side gives location offset (-5,-5) and size offset (10,10), so the display rectangle
    ''' starts 5 pixels further up-left and is 110x110.
    ''' </summary>
    Public ReadOnly Property DisplayBounds() As GraphicsRectangleF
        Get
            Dim r As GraphicsRectangleF = Bounds
            r.X += m_ComposeLocationOffset.X
            r.Y += m_ComposeLocationOffset.Y
            r.Width += m_ComposeDimensionsOffset.X
            r.Height += m_ComposeDimensionsOffset.Y
            Return r
        End Get
    End Property

    ''' <summary>
    ''' Unions this object's display bounds with those of every bounded object whose Bounding names
    ''' this object, giving the area covered by the group.
    ''' </summary>
    Public Function GetTransitionBounds() As GraphicsRectangleF
        Dim disBounds As GraphicsRectangleF = DisplayBounds
        Dim b As GraphicsBounding = Bounding
        If b IsNot Nothing Then
            For Each o As GraphicsObject In b.GetBoundedObjects()
                If o.Bounding.[Object] = Name Then
                    Dim oBounds As GraphicsRectangleF = o.DisplayBounds
                    disBounds = GraphicsRectangleF.Union(disBounds, oBounds)
                End If
            Next
        End If
        Return disBounds
    End Function

    ''' <summary>
    ''' GraphicsRectangleF.Offsets compares the plain bounds with the transition bounds above.
    ''' </summary>
    Public Function GetTransitionDisplayOffset() As GraphicsRectangleF
        Dim ownBounds As GraphicsRectangleF = Bounds
        Dim tbounds As GraphicsRectangleF = GetTransitionBounds()
        Return GraphicsRectangleF.Offsets(ownBounds, tbounds)
    End Function

    ''' <summary>
    ''' Projects the display size through the transform resource against the composition size; the
    ''' projected X and Y are added as offsets and width and height are replaced. Sizes are rounded
    ''' by CInt before projection.
    ''' </summary>
    Public Function GetTransformedBounds() As GraphicsRectangleF
        Dim disBounds As GraphicsRectangleF = DisplayBounds
        Dim t As GraphicsTransform = Transform
        If t IsNot Nothing Then
            Dim tr As GraphicsTransformResource = DirectCast(t.GetResource(), GraphicsTransformResource)
            If tr IsNot Nothing Then
                Dim r As GraphicsRectangleF = tr.ProjectRectangle(m_Composition.Size, New GraphicsSize(CInt(disBounds.Width), CInt(disBounds.Height)))
                disBounds.X += r.X
                disBounds.Y += r.Y
                disBounds.Width = r.Width
                disBounds.Height = r.Height
            End If
        End If
        Return disBounds
    End Function

    Public ReadOnly Property DisplayOffset() As GraphicsRectangleF
        Get
            Return GraphicsRectangleF.Offsets(Bounds, DisplayBounds)
        End Get
    End Property

    Protected Overridable ReadOnly Property RenderWidth() As Integer
        Get
            Return CInt(Width)
        End Get
    End Property

    Protected Overridable ReadOnly Property RenderHeight() As Integer
        Get
            Return CInt(Height)
        End Get
    End Property

    ''' <summary>
    ''' If the effects graph was built on another surface (the first render, or a resize replaced
    ''' m_Surface), it is invalidated so it rebuilds on the new one.
    ''' </summary>
    Protected Overridable Sub CreateSurface()
        CreateSurfaceInternal(m_Surface, RenderWidth, RenderHeight)
        If Not Object.ReferenceEquals(m_EffectsGraph.Surface, m_Surface) Then
            m_EffectsGraph.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' A zero or negative size leaves dest as it is, so no surface exists until the object has a
    ''' positive size. A new surface is made only when the size changes, and it is created before
    ''' the old one is disposed. The trailing Invalidate() raises the level back to Render after
    ''' Render lowered it.
    ''' </summary>
    Private Sub CreateSurfaceInternal(ByRef dest As GraphicsSurface, ByVal w As Integer, ByVal h As Integer)
        Dim s As GraphicsSize = New GraphicsSize(w, h)
        If s.Height > 0 And s.Width > 0 Then
            If dest Is Nothing OrElse s <> dest.Size Then
                Dim oldSurface As GraphicsSurface = dest
                Dim p As GraphicsSurfaceProperties
                p.Size = s
                p.Type = GraphicsSurfaceType.RenderTarget
                p.PixelFormat = GraphicsPixelFormat.BGRA
                dest = m_Composition.Device.CreateSurface(p)
                If oldSurface IsNot Nothing Then
                    oldSurface.Dispose()
                End If
                Invalidate()
            End If
        End If
    End Sub

    <Browsable(False)> _
    ReadOnly Property Surface() As GraphicsSurface
        Get
            Return m_Surface
        End Get
    End Property

    <Category("Rendering")> _
    ReadOnly Property Transform() As GraphicsTransform
        Get
            Return DirectCast(GetProperty(TRANSFORM_PROPERTY).Value, GraphicsTransform)
        End Get
    End Property

    ''' <summary>
    ''' Draws only when a Render-level invalidation is pending; the level is lowered first so
    ''' invalidations raised while drawing survive. Hidden objects and objects without a surface
    ''' still get their surface resized but are not drawn.
    ''' </summary>
    Public Sub Render(ByVal ctx As GraphicsContext)
        If m_Invalidated = InvalidatedType.Render Then
            m_Invalidated = InvalidatedType.Composition
            CreateSurface()
            If m_Surface IsNot Nothing AndAlso m_Visible Then
                OnRender(ctx)
                OnRenderEffects(ctx)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Groups a surface with the location and size offsets of the content drawn on it.
    ''' </summary>
    Private Structure ComposeLayer
        Public Surface As GraphicsSurface
        Public LocationOffset As GraphicsVector
        Public DimensionsOffset As GraphicsVector
    End Structure

    ''' <summary>
    ''' Builds and runs the chain of effect resources that turns the object's surface into the
    ''' compose surface. It keeps the graph across frames and rebuilds only after Invalidate.
    ''' </summary>
    Private Class EffectsGraph
        Public Surface As GraphicsSurface
        Public PrimarySurface As GraphicsEffectSurface
        Public DestinationSurface As GraphicsEffectSurface
        Public RootEffect As GraphicsEffectResource
        Public CompositeEffect1 As GraphicsEffectResource
        Public CompositeEffect2 As GraphicsEffectResource
        Public Bounds As GraphicsRectangleF
        Public Invalidated As Boolean = True
        Public Effects As GraphicsPropertiesList

        ''' <summary>
        ''' Only sets the flag; the graph is torn down and rebuilt on the next Build.
        ''' </summary>
        Public Sub Invalidate()
            If Not Invalidated Then
                Invalidated = True
            End If
        End Sub

        ''' <summary>
        ''' Surface is only dropped, not disposed, because it belongs to the GraphicsObject; the
        ''' effect surfaces and composite effects created by Build are disposed here.
        ''' </summary>
        Public Sub Clear()
            Surface = Nothing
            Bounds = CType(Nothing, GraphicsRectangleF)
            If PrimarySurface IsNot Nothing Then
                PrimarySurface.Dispose()
                PrimarySurface = Nothing
            End If
            If DestinationSurface IsNot Nothing Then
                DestinationSurface.Dispose()
                DestinationSurface = Nothing
            End If
            If CompositeEffect1 IsNot Nothing Then
                CompositeEffect1.Dispose()
                CompositeEffect1 = Nothing
            End If
            If CompositeEffect2 IsNot Nothing Then
                CompositeEffect2.Dispose()
                CompositeEffect2 = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Chains every effect of the given mode, skipping type None and effects without a
        ''' resource, in list order: the first takes input and each later one takes the previous
        ''' output. For [Blur(Replace), Shadow(Shadow), Glow(Replace)] in Replace mode, Blur reads
        ''' input, Glow reads Blur's output and Glow's output is returned. With no match it returns
        ''' Nothing. Each list item is cast to GraphicsEffect.
        ''' </summary>
        Private Function BuildEffectsGraph(ByVal l As GraphicsPropertiesList, ByVal input As GraphicsEffectSurface, ByVal mode As GraphicsEffectMode) As GraphicsEffectSurface
            Dim prevSurface As GraphicsEffectSurface = Nothing
            For i As Integer = 0 To l.Count - 1
                Dim p As GraphicsProperties = l(i)
                Dim e As GraphicsEffect = CType(p, GraphicsEffect)
                If e.Type <> GraphicsEffectType.None AndAlso e.Mode = mode Then
                    Dim effect As GraphicsEffectResource = CType(e.GetResource(), GraphicsEffectResource)
                    If effect IsNot Nothing Then
                        If prevSurface Is Nothing Then
                            prevSurface = input
                        End If
                        effect.SetInput(0, prevSurface)
                        prevSurface = effect.GetOutput()
                    End If
                End If
            Next
            Return prevSurface
        End Function

        ''' <summary>
        ''' Renders every effect resource in the list, whatever its mode or type, before the graph
        ''' is drawn.
        ''' </summary>
        Private Sub RenderEffectsResources(ByVal l As GraphicsPropertiesList)
            For i As Integer = 0 To l.Count - 1
                Dim p As GraphicsProperties = l(i)
                Dim e As GraphicsEffect = CType(p, GraphicsEffect)
                Dim effect As GraphicsEffectResource = CType(e.GetResource(), GraphicsEffectResource)
                If effect IsNot Nothing Then
                    effect.Render()
                End If
            Next
        End Sub

        ''' <summary>
        ''' Sizes output to the graph's rectangle through CreateSurfaceInternal, which can replace
        ''' the surface and invalidate the object. The surface is then cleared to transparent and
        ''' the effect output drawn into it.
        ''' </summary>
        Private Sub RenderEffectsGraph(ByVal o As GraphicsObject, ByVal ctx As GraphicsContext, ByVal input As GraphicsEffectSurface, ByRef output As GraphicsSurface)
            Dim r As GraphicsRectangleF = input.GetRectangle()
            o.CreateSurfaceInternal(output, CInt(r.Width), CInt(r.Height))
            If output IsNot Nothing Then
                ctx.Clear(output, ColorF.Transparent)

                ctx.BeginRender(output)

                Dim i As GraphicsDrawEffectProperties
                i.Surface = input
                ctx.DrawEffect(i)

                ctx.EndRender()
            End If
        End Sub

        ''' <summary>
        ''' Rebuilds only after Invalidate. Replace effects act on the primary surface; Shadow
        ''' effects read the replace result (or the primary surface), and their output is composited
        ''' under it with the shadow on input 0. Finish effects read that result and are composited
        ''' the same way. With only a Shadow effect, the destination is CompositeEffect1's output
        ''' over the primary surface.
        ''' </summary>
        Public Sub Build(ByVal dev As GraphicsDevice, ByVal ctx As GraphicsContext, ByVal l As GraphicsPropertiesList, ByVal s As GraphicsSurface)
            If Invalidated Then
                Invalidated = False
                Clear()
                Surface = s
                Effects = l
                PrimarySurface = dev.CreateEffectsSurface(Surface)
                Dim replacePipeline As GraphicsEffectSurface = BuildEffectsGraph(l, PrimarySurface, GraphicsEffectMode.Replace)
                Dim source As GraphicsEffectSurface = replacePipeline
                If source Is Nothing Then
                    source = PrimarySurface
                End If
                Dim shadowPipeline As GraphicsEffectSurface = BuildEffectsGraph(l, source, GraphicsEffectMode.Shadow)
                Dim composeSurface As GraphicsEffectSurface = replacePipeline
                If shadowPipeline IsNot Nothing Then
                    Dim p As GraphicsEffectProperties
                    p.Type = GraphicsEffectType.Composite
                    p.Mode = GraphicsEffectMode.Replace
                    CompositeEffect1 = dev.CreateEffect(p)
                    CompositeEffect1.SetInput(0, shadowPipeline)
                    CompositeEffect1.SetInput(1, source)
                    composeSurface = CompositeEffect1.GetOutput()
                End If
                If composeSurface Is Nothing Then
                    composeSurface = PrimarySurface
                End If
                Dim finishPipeline As GraphicsEffectSurface = BuildEffectsGraph(l, composeSurface, GraphicsEffectMode.Finish)
                DestinationSurface = composeSurface
                If finishPipeline IsNot Nothing Then
                    Dim p As GraphicsEffectProperties
                    p.Type = GraphicsEffectType.Composite
                    p.Mode = GraphicsEffectMode.Replace
                    CompositeEffect2 = dev.CreateEffect(p)
                    CompositeEffect2.SetInput(0, finishPipeline)
                    CompositeEffect2.SetInput(1, composeSurface)
                    DestinationSurface = CompositeEffect2.GetOutput()
                End If

                ' The graph's rectangle can extend beyond the surface, for instance with negative
                ' X and Y for a shadow, which Render turns into compose offsets.
                Bounds = DestinationSurface.GetRectangle()
            End If
        End Sub

        ''' <summary>
        ''' Draws the built graph into the object's compose surface, then records how far the output
        ''' extends beyond the plain render. With bounds (-10,-10,120,120) and a 100x100 render, the
        ''' location offset is (-10,-10) and the size offset (20,20).
        ''' </summary>
        Public Sub Render(ByVal o As GraphicsObject, ByVal ctx As GraphicsContext)
            If DestinationSurface IsNot Nothing Then
                RenderEffectsResources(Effects)
                RenderEffectsGraph(o, ctx, DestinationSurface, o.m_ComposeSurface)
                o.m_ComposeLocationOffset = New GraphicsVector(Bounds.X, Bounds.Y, 0)
                o.m_ComposeDimensionsOffset = New GraphicsVector(Bounds.Width - o.RenderWidth, Bounds.Height - o.RenderHeight, 0)
            End If
        End Sub
    End Class

    Private m_EffectsGraph As New EffectsGraph()

    ''' <summary>
    ''' Offsets are reset first so an object without effects composes at its plain bounds. The
    ''' effects list is locked while the graph is built or torn down, keeping it stable against
    ''' other code that locks the same SyncRoot.
    ''' </summary>
    Protected Overridable Sub OnRenderEffects(ByVal ctx As GraphicsContext)
        m_ComposeLocationOffset = Nothing
        m_ComposeDimensionsOffset = Nothing

        Dim l As GraphicsPropertiesList = Effects
        SyncLock l.SyncRoot
            If l.Count > 0 Then
                m_EffectsGraph.Build(m_Composition.Device, ctx, l, m_Surface)
                m_EffectsGraph.Render(Me, ctx)
            Else
                ' Without effects the compose surface is dropped so GetComposeSurface falls back
                ' to m_Surface, and the graph is marked invalid so it rebuilds when effects come
                ' back.
                If m_ComposeSurface IsNot Nothing Then
                    m_ComposeSurface.Dispose()
                    m_ComposeSurface = Nothing
                End If
                m_EffectsGraph.Clear()

                m_EffectsGraph.Invalidate()
            End If
        End SyncLock
    End Sub

    Protected Overridable Sub OnRender(ByVal ctx As GraphicsContext)
    End Sub

    ''' <summary>
    ''' Objects that were never given a surface or are hidden are not drawn.
    ''' </summary>
    Public Sub Compose(ByVal ctx As GraphicsContext)
        If m_Surface IsNot Nothing AndAlso m_Visible Then
            OnCompose(ctx)
        End If
    End Sub

    ''' <summary>
    ''' Turns an anchor point into the top-left corner: right anchors subtract the full width,
    ''' centre anchors half, and likewise for height. With a BottomRight anchor, point (200,150) and
    ''' size (100,50) give (100,100). ConvertFromAnchored is the exact inverse.
    ''' </summary>
    Public Shared Sub ConvertToAnchored(ByRef l As GraphicsVector, ByVal d As GraphicsVector, ByVal a As GraphicsAnchor)
        Select Case a
            Case GraphicsAnchor.TopRight, GraphicsAnchor.MiddleRight, GraphicsAnchor.BottomRight
                l.X -= d.X
            Case GraphicsAnchor.TopCenter, GraphicsAnchor.MiddleCenter, GraphicsAnchor.BottomCenter
                l.X -= d.X / 2
        End Select
        Select Case a
            Case GraphicsAnchor.MiddleLeft, GraphicsAnchor.MiddleCenter, GraphicsAnchor.MiddleRight
                l.Y -= d.Y / 2
            Case GraphicsAnchor.BottomLeft, GraphicsAnchor.BottomCenter, GraphicsAnchor.BottomRight
                l.Y -= d.Y
        End Select
    End Sub

    Public Shared Sub ConvertFromAnchored(ByRef l As GraphicsVector, ByVal d As GraphicsVector, ByVal a As GraphicsAnchor)
        Select Case a
            Case GraphicsAnchor.TopRight, GraphicsAnchor.MiddleRight, GraphicsAnchor.BottomRight
                l.X += d.X
            Case GraphicsAnchor.TopCenter, GraphicsAnchor.MiddleCenter, GraphicsAnchor.BottomCenter
                l.X += d.X / 2
        End Select
        Select Case a
            Case GraphicsAnchor.MiddleLeft, GraphicsAnchor.MiddleCenter, GraphicsAnchor.MiddleRight
                l.Y += d.Y / 2
            Case GraphicsAnchor.BottomLeft, GraphicsAnchor.BottomCenter, GraphicsAnchor.BottomRight
                l.Y += d.Y
        End Select
    End Sub

    ''' <summary>
    ''' Builds one draw call. A masking object only writes to the mask buffer; otherwise the mask
    ''' objects from the same composition that are visible are drawn into the mask first, and the
    ''' model reads the mask only if at least one was drawn. The Finally block closes the mask pass
    ''' even when a mask object fails.
    ''' </summary>
    Protected Overridable Sub OnCompose(ByVal ctx As GraphicsContext)
        Dim draw As New GraphicsModelProperties
        If m_Masking Then
            draw.MaskMode = GraphicsMaskMode.Write
        Else
            Dim m As GraphicsMask = Mask
            If m IsNot Nothing Then
                m.InitializeMask()
                Dim objects() As GraphicsObject = m.CurrentObjects
                If objects IsNot Nothing Then
                    Dim hasObjects As Boolean = False
                    ctx.BeginDrawMask()
                    Try
                        For Each o As GraphicsObject In objects
                            If Object.ReferenceEquals(o.OwnerComposition, m_Composition) AndAlso o.m_Visible Then
                                o.BeginMasking()
                                o.Compose(ctx)
                                o.EndMasking()
                                hasObjects = True
                            End If
                        Next
                    Finally
                        ctx.EndDrawMask()
                    End Try

                    If hasObjects Then
                        draw.MaskMode = GraphicsMaskMode.Read
                        draw.MaskInverted = m.Inverted
                    Else
                        draw.MaskMode = GraphicsMaskMode.None
                    End If
                End If
            End If
        End If
        Dim objBounding As GraphicsBounding = Me.Bounding
        ' An object bound to a named object lets its Bounding update it first; a True result
        ' requests a redraw.
        If (objBounding IsNot Nothing AndAlso Not String.IsNullOrEmpty(objBounding.[Object])) Then
            If objBounding.Render(Me) Then
                Invalidate()
            End If
        End If

        draw.Crop = Crop
        draw.Buffer = DirectCast(Geometry.GetResource(), GraphicsVertexBufferResource)
        draw.Surface = GetComposeSurface()
        draw.Opacity = Opacity
        draw.Transform = Transform
        Dim d As GraphicsVector = Dimensions
        Dim l As GraphicsVector = RenderLocation
        ' The drawn rectangle is the plain one enlarged by the effects offsets, so shadows and
        ' glows are not clipped.
        draw.Location = l + m_ComposeLocationOffset
        draw.Dimensions = d + m_ComposeDimensionsOffset

        ' Keeps the transform centred on the object itself rather than on the enlarged rectangle:
        ' each axis gets (enlarged centre minus original centre) divided by the enlarged size.
        ' With width 100, location offset -20 and size offset 20, that is (60 - 70) / 120, about
        ' -0.083; symmetric padding gives 0. A zero-size axis keeps 0.
        Dim offset As New GraphicsVector()
        If d.X > 0 Then
            offset.X = ((draw.Dimensions.X / 2) - (((d.X / 2)) - m_ComposeLocationOffset.X)) / draw.Dimensions.X
        End If
        If d.Y > 0 Then
            offset.Y = ((draw.Dimensions.Y / 2) - (((d.Y / 2)) - m_ComposeLocationOffset.Y)) / draw.Dimensions.Y
        End If
        draw.Transform.SetCenterOffset(offset)

        draw.Perspective = Perspective
        draw.CompositingMode = CompositingMode
        ctx.DrawModel(draw)
    End Sub

    ''' <summary>
    ''' Effects output when there is one, otherwise the plain surface.
    ''' </summary>
    Private Function GetComposeSurface() As GraphicsSurface
        If m_ComposeSurface IsNot Nothing Then
            Return m_ComposeSurface
        End If
        Return m_Surface
    End Function


    Public Overridable Function IsExportable() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Selection state comes from the render composition's editor; other compositions report False.
    ''' </summary>
    Public Overridable Function IsSelected() As Boolean
        If TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Return DirectCast(m_Composition, GraphicsCompositionRenderBase).Editor.IsSelected(Me)
        End If
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return Name & " " & Me.GetType().Name
    End Function

    Public Overridable Function GenerateColor() As ColorF
        Return ColorF.White
    End Function

    ''' <summary>
    ''' Location is the anchor point and these assignments do not convert it. Right and Bottom go
    ''' through the X, Y, Width and Height setters, so each raises a separate change; on an 800x600
    ''' composition, docking a 200-wide object Right puts X at 600. Locked objects do not move.
    ''' </summary>
    Public Sub Dock(ByVal t As GraphicsDock)
        If Not Locked Then
            Select Case t
                Case GraphicsDock.Fill
                    Location = GraphicsVector.Zero
                    Dimensions = New GraphicsVector(m_Composition.Width, m_Composition.Height, Depth)
                Case GraphicsDock.Top
                    Location = GraphicsVector.Zero
                    Dimensions = New GraphicsVector(m_Composition.Width, Height, Depth)
                Case GraphicsDock.Left
                    Location = GraphicsVector.Zero
                    Dimensions = New GraphicsVector(Width, m_Composition.Height, Depth)
                Case GraphicsDock.Right
                    Y = 0
                    X = m_Composition.Width - Width
                    Height = m_Composition.Height
                Case GraphicsDock.Bottom
                    X = 0
                    Y = m_Composition.Height - Height
                    Width = m_Composition.Width
            End Select
        End If
    End Sub

    ''' <summary>
    ''' The four z-order helpers delegate to a render composition and do nothing for other owners.
    ''' </summary>
    Public Sub MoveToBack()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            DirectCast(m_Composition, GraphicsCompositionRenderBase).MoveToBack(Me)
        End If
    End Sub

    Public Sub MoveToFront()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            DirectCast(m_Composition, GraphicsCompositionRenderBase).MoveToFront(Me)
        End If
    End Sub

    Public Sub MoveBack()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            DirectCast(m_Composition, GraphicsCompositionRenderBase).MoveBack(Me)
        End If
    End Sub

    Public Sub MoveForward()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            DirectCast(m_Composition, GraphicsCompositionRenderBase).MoveForward(Me)
        End If
    End Sub

    ''' <summary>
    ''' Copies the object by writing it to XML with default flags and reading it into a new instance
    ''' of the same type name in the same composition.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim doc As New XmlDocument()
        Dim n As XmlNode = ToXML(doc)
        Dim o As GraphicsObject = DirectCast(GraphicsXML.CreateByName(m_TypeName, m_Composition), GraphicsObject)
        o.FromXML(n)
        Return o
    End Function

    Friend Overridable Function GetData() As IGraphicsData
        Return m_Data
    End Function

    ''' <summary>
    ''' Drains all pending data batches before returning, passing each non-empty batch to
    ''' OnProcessData.
    ''' </summary>
    Protected Overridable Sub OnProcessTasks()
        If m_Data IsNot Nothing Then
            While m_Data.IsPending()
                Dim items() As IGraphicsDataItem = m_Data.GetNextPendingItems()
                If items IsNot Nothing Then
                    OnProcessData(items)
                End If
            End While
        End If
    End Sub

    ''' <summary>
    ''' Entry point for the task system; all the work is in the overridable OnProcessTasks.
    ''' </summary>
    Private Sub Process() Implements IGraphicsTask.Process
        OnProcessTasks()
    End Sub

    ''' <summary>
    ''' Stacking order is owned by the render composition; both accessors require one.
    ''' </summary>
    Public Property ZIndex() As Integer Implements IGraphicsObject.ZIndex
        Get
            Return DirectCast(m_Composition, GraphicsCompositionRenderBase).GetObjectZIndex(Me)
        End Get
        Set(idx As Integer)
            DirectCast(m_Composition, GraphicsCompositionRenderBase).SetObjectZIndex(Me, idx)
        End Set
    End Property

    ''' <summary>
    ''' Reads StaticValue, unlike the public Visible, while writes go through the public setter and
    ''' its change handling.
    ''' </summary>
    Private Property IGraphicsObject_Visible() As Boolean Implements IGraphicsObject.Visible
        Get
            Return CBool(GetProperty(VISIBLE_PROPERTY).StaticValue)
        End Get
        Set(v As Boolean)
            Me.Visible = v
        End Set
    End Property

    ''' <summary>
    ''' Grows a rectangle to cover every object, using transformed bounds when displayRect is set.
    ''' Starting from (0,0,10,10), a rect at (-5,2,10,10) moves X to -5 with width 15, and its
    ''' bottom 12 raises height to 12. An empty array returns Empty.
    ''' </summary>
    Shared Function GetExtent(ByVal oo() As GraphicsObject, ByVal displayRect As Boolean) As GraphicsRectangleF
        Dim r As GraphicsRectangleF = GraphicsRectangleF.Empty
        For Each o As GraphicsObject In oo
            Dim oRect As GraphicsRectangleF = Nothing
            If displayRect Then
                oRect = o.GetTransformedBounds()
            Else
                oRect = o.Bounds
            End If
            If r = GraphicsRectangleF.Empty Then
                r = oRect
            Else
                If (oRect.X < r.X) Then
                    r.Width += r.X - oRect.X
                    r.X = oRect.X
                End If
                If (oRect.Y < r.Y) Then
                    r.Height += r.Y - oRect.Y
                    r.Y = oRect.Y
                End If
                If (oRect.Right > r.Right) Then
                    r.Width += oRect.Right - r.Right
                End If
                If (oRect.Bottom > r.Bottom) Then
                    r.Height += oRect.Bottom - r.Bottom
                End If
            End If
        Next
        Return r
    End Function

    ''' <summary>
    ''' Renders first (drawing only if a Render-level invalidation is pending), then copies the
    ''' compose surface into a readable surface of the same properties and writes it to a new
    ''' MemoryStream owned by the caller. Returns Nothing when no surface exists.
    ''' </summary>
    Public Function RenderToStream() As System.IO.Stream
        Dim ctx As GraphicsContext = m_Composition.Device.GetContext()
        Render(ctx)
        Dim s As GraphicsSurface = GetComposeSurface()
        If s IsNot Nothing Then
            Dim sp As GraphicsSurfaceProperties = s.Properties
            sp.Type = GraphicsSurfaceType.Read
            Using o As GraphicsSurface = m_Composition.Device.CreateSurface(sp)
                ctx.CopySurface(s, o)
                Dim vs As New MemoryStream()
                o.ToStream(vs)
                Return vs
            End Using
        End If
        Return Nothing
    End Function

    Public Overrides Function ToXML(ByVal x As XmlDocument, Optional ByVal flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As XmlNode
        Dim n As XmlNode = MyBase.ToXML(x, flags)
        ' Animations are written only when every IncludeAll bit is set. Clone uses the default
        ' flags, so this class adds no Animations node there.
        If (flags And GraphicsXMLFlags.IncludeAll) = GraphicsXMLFlags.IncludeAll Then
            ' Animations live in the root composition keyed by object, so they are collected from
            ' there and written under this object's node.
            Dim animsNode As XmlNode = DirectCast(m_Composition.GetRootComposition(), GraphicsComposition).GetAllAnimationBuildersForObject(Me).ToXML(x, "Animations")
            n.AppendChild(animsNode)
        End If
        Return n
    End Function

    Public Overrides Sub FromXML(ByVal n As XmlNode, Optional ByVal excludedProperties() As GraphicsProperty = Nothing, Optional ByVal typeName As String = Nothing)
        MyBase.FromXML(n, excludedProperties, typeName)
        ImportAnimationsXML(n)
    End Sub

    ''' <summary>
    ''' Does nothing without an Animations child node; otherwise every animation builder the root
    ''' composition holds for this object is replaced by the imported list.
    ''' </summary>
    Public Sub ImportAnimationsXML(ByVal n As XmlNode)
        Dim animationsNode As XmlNode = n.SelectSingleNode("Animations")
        If animationsNode IsNot Nothing Then
            Dim rootcomposition As GraphicsComposition = DirectCast(m_Composition.GetRootComposition(), GraphicsComposition)
            Dim pl As New GraphicsPropertiesList()
            pl.FromXML(animationsNode, rootcomposition)
            rootcomposition.ReplaceAllAnimationBuildersForObject(Me, pl)
        End If
    End Sub
End Class
