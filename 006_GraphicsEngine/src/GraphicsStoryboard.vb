''' <summary>
''' The animation builders that play for one event, or for one data field of a data event.
''' </summary>
<GraphicsXMLAttribute("Storyboard", False)>
Public Class GraphicsStoryboard
    Inherits GraphicsCompositionProperties

    Public Const TYPE_PROPERTY As String = "Type"
    Public Const DATA_NAME_PROPERTY As String = "DataName"
    Public Const ANIMATIONS_PROPERTY As String = "Animations"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(TYPE_PROPERTY, GraphicsEventType.None)
        AddProperty(DATA_NAME_PROPERTY, "")
        AddProperty(ANIMATIONS_PROPERTY, New GraphicsPropertiesList)
    End Sub

    Public Property Type() As GraphicsEventType
        Get
            Return GetProperty(TYPE_PROPERTY).Value
        End Get
        Set(ByVal value As GraphicsEventType)
            GetProperty(TYPE_PROPERTY).Value = value
        End Set
    End Property

    Public Property DataName() As String
        Get
            Return GetProperty(DATA_NAME_PROPERTY).Value
        End Get
        Set(ByVal value As String)
            GetProperty(DATA_NAME_PROPERTY).Value = value
        End Set
    End Property

    Public ReadOnly Property Animations() As GraphicsPropertiesList
        Get
            Return GetProperty(ANIMATIONS_PROPERTY).Value
        End Get
    End Property

    ''' <summary>
    ''' Continuous events get continuous builders; every other event plays fixed ones.
    ''' </summary>
    Public Shared Function GetAnimationBuilderType(ByVal e As GraphicsEventType) As GraphicsAnimationBuilderType
        If e = GraphicsEventType.Continuous Then Return GraphicsAnimationBuilderType.Continuous
        Return GraphicsAnimationBuilderType.Fixed
    End Function

    ''' <summary>
    ''' Adds the animations of every builder to the timeline.
    ''' </summary>
    Public Sub Build(ByVal t As GraphicsTimeline)
        For Each b As GraphicsAnimationBuilder In GetBuilders()
            b.Build(t, Type)
        Next
    End Sub

    Private Function GetBuilders() As GraphicsAnimationBuilder()
        Return CType(Animations.ToArray(Of GraphicsAnimationBuilder)(), GraphicsAnimationBuilder())
    End Function

    Public Function HasAnimations() As Boolean
        Return Animations.Count > 0
    End Function

    ''' <summary>
    ''' Removes the builders whose object is no longer in the composition.
    ''' </summary>
    Public Sub ClearUnusedAnimations()
        For Each b As GraphicsAnimationBuilder In GetBuilders()
            If b.FindObject() Is Nothing Then
                Animations.Remove(b)
            End If
        Next
    End Sub

    Public Function GetAnimationBuildersForObject(ByVal name As String) As GraphicsAnimationBuilder()
        Return Array.FindAll(GetBuilders(), Function(b) b.Object = name)
    End Function

    ''' <summary>
    ''' The index-th builder of the object, or Nothing.
    ''' </summary>
    Public Function GetAnimationBuilderByIndex(ByVal objectName As String, ByVal index As Integer) As GraphicsAnimationBuilder
        Dim a() As GraphicsAnimationBuilder = GetAnimationBuildersForObject(objectName)
        If index >= 0 AndAlso index < a.Length Then Return a(index)
        Return Nothing
    End Function

    ''' <summary>
    ''' Puts b in place of the index-th builder of its object, or adds it when there is none.
    ''' </summary>
    Public Sub SetAnimationBuilderByIndex(ByVal index As Integer, ByVal b As GraphicsAnimationBuilder)
        Dim old As GraphicsAnimationBuilder = GetAnimationBuilderByIndex(b.Object, index)
        If old Is Nothing Then
            Animations.Add(b)
        Else
            Dim l As GraphicsPropertiesList = Animations
            Dim i As Integer = Array.IndexOf(GetBuilders(), old)
            l.Insert(i, b)
            l.Remove(old)
        End If
    End Sub

    ''' <summary>
    ''' A new builder of the given XML type for this storyboard's composition.
    ''' </summary>
    Public Function Create(ByVal typeName As String) As GraphicsAnimationBuilder
        Return TryCast(GraphicsXML.CreateByName(typeName, m_Composition), GraphicsAnimationBuilder)
    End Function
End Class

''' <summary>
''' Builds the animations of one object for an event. Delay and Duration, in seconds, place each
''' animation on the timeline; Speed is in cycles per second for continuous builders.
''' </summary>
Public MustInherit Class GraphicsAnimationBuilder
    Inherits GraphicsObjectReference
    Implements ICloneable

    Public Const DELAY_PROPERTY As String = "Delay"
    Public Const DURATION_PROPERTY As String = "Duration"
    Public Const SPEED_PROPERTY As String = "Speed"

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(DELAY_PROPERTY, 0.0F)
        AddProperty(DURATION_PROPERTY, 1.0F)
        AddProperty(SPEED_PROPERTY, 1.0F)
    End Sub

    Public Property Delay() As Single
        Get
            Return GetProperty(DELAY_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(DELAY_PROPERTY).Value = value
        End Set
    End Property

    Public Property Duration() As Single
        Get
            Return GetProperty(DURATION_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(DURATION_PROPERTY).Value = value
        End Set
    End Property

    Public Property Speed() As Single
        Get
            Return GetProperty(SPEED_PROPERTY).Value
        End Get
        Set(ByVal value As Single)
            GetProperty(SPEED_PROPERTY).Value = value
        End Set
    End Property

    Friend Function FindObject() As GraphicsObject
        Return TryCast(GetObject(), GraphicsObject)
    End Function

    ''' <summary>
    ''' Adds this builder's animations for event e; nothing when the object is not found.
    ''' </summary>
    Public Sub Build(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType)
        Dim o As GraphicsObject = FindObject()
        If o IsNot Nothing Then
            BuildInternal(t, e, o)
        End If
    End Sub

    Protected MustOverride Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)

    ''' <summary>
    ''' A new animation of this builder's object over Delay to Delay + Duration. The object is set
    ''' first, so that the caller's Property resolves against it.
    ''' </summary>
    Protected Function CreateAnimation() As GraphicsAnimation
        Dim a As New GraphicsAnimation(m_Composition)
        a.Object = Me.Object
        a.StartPosition = Delay
        a.StopPosition = Delay + Duration
        Return a
    End Function

    ''' <summary>
    ''' Out events play the in animation backwards.
    ''' </summary>
    Protected Function GetReverse(ByVal e As GraphicsEventType) As Boolean
        Return e = GraphicsEventType.TransitionOut OrElse e = GraphicsEventType.DataChangeOut
    End Function

    ''' <summary>
    ''' Speed as the change for one frame of the device.
    ''' </summary>
    Protected Function GetSpeed() As Single
        Dim r As GraphicsRational = m_Composition.Device.FrameRate
        Return Speed * r.Denominator / r.Numerator
    End Function

    Public Function Clone() As Object Implements ICloneable.Clone
        Return GraphicsXML.Clone(Me, m_Composition)
    End Function
End Class

''' <summary>
''' Flies the object in from the edge of the composition named by Direction.
''' </summary>
<GraphicsAnimationBuilderXML("Fly", GraphicsAnimationBuilderType.Fixed, True)>
Public Class FlyTransition
    Inherits DirectionBuilder

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
        Dim l As GraphicsProperty = o.GetProperty("Location")
        Dim lTo As GraphicsVector = l.StaticValue
        Dim lFrom As GraphicsVector = lTo
        Dim b As GraphicsRectangleF = o.Bounds
        Dim sz As GraphicsSize = m_Composition.GetRootComposition().Size

        Select Case Direction
            Case GraphicsDirection.Left, GraphicsDirection.TopLeft, GraphicsDirection.BottomLeft
                lFrom.X -= b.Right
            Case GraphicsDirection.Right, GraphicsDirection.TopRight, GraphicsDirection.BottomRight
                lFrom.X += sz.Width - b.X
        End Select
        Select Case Direction
            Case GraphicsDirection.Top, GraphicsDirection.TopLeft, GraphicsDirection.TopRight
                lFrom.Y -= b.Bottom
            Case GraphicsDirection.Bottom, GraphicsDirection.BottomLeft, GraphicsDirection.BottomRight
                lFrom.Y += sz.Height - b.Y
        End Select

        Dim a As GraphicsAnimation = CreateAnimation()
        a.Property = l.Name
        a.From = lFrom
        a.To = lTo
        If GetReverse(e) Then
            a.PostAction = GraphicsAnimationAction.Hold
            a.Reverse()
        Else
            a.PreAction = GraphicsAnimationAction.Hold
        End If
        t.Animations.Add(a)
    End Sub
End Class

''' <summary>
''' Holds an object's place in a storyboard and animates nothing.
''' </summary>
<GraphicsAnimationBuilderXML("None", GraphicsAnimationBuilderType.Fixed, True)>
Public Class NoneTransition
    Inherits GraphicsAnimationBuilder

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub

    Protected Overrides Sub BuildInternal(ByVal t As GraphicsTimeline, ByVal e As GraphicsEventType, ByVal o As GraphicsObject)
    End Sub
End Class
