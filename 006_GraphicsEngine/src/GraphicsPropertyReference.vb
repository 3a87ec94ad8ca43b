''' <summary>
''' Extends an object reference with a dotted property path, resolved against the referenced object
''' into CurrentProperty. On each change the base resolves the object first. This class then
''' resolves the path again when the path itself changes, or when the resolved object is not the one
''' the path was last resolved on. Vector-valued steps are wrapped so their X, Y and Z components
''' can be addressed.
''' </summary>
Public Class GraphicsPropertyReference
    Inherits GraphicsObjectReference

    Public Const PROPERTY_PROPERTY As String = "Property"

    Protected m_Property As GraphicsProperty

    ''' <summary>
    ''' The object the cached property was resolved on, compared by reference to spot a stale
    ''' m_Property.
    ''' </summary>
    Private m_PropertyOwner As Object

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
        AddProperty(PROPERTY_PROPERTY, "")
    End Sub

    Public Property [Property]() As String
        Get
            Return CType(GetProperty(PROPERTY_PROPERTY).Value, String)
        End Get
        Set(ByVal value As String)
            GetProperty(PROPERTY_PROPERTY).Value = value
        End Set
    End Property

    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' The base runs first, so m_Object already reflects a changed Object name before the
        ' comparison below.
        MyBase.OnPropertyChanged(e)

        If e.Property.Name = PROPERTY_PROPERTY OrElse Not Object.ReferenceEquals(m_Object, m_PropertyOwner) Then
            RefreshProperty()
        End If
    End Sub

    Public Sub RefreshProperty()
        ' With no object, m_Property and its owner are left as they were.
        If m_Object IsNot Nothing Then
            Dim s As String = [Property]

            m_Property = GetSubProperty(m_Object, s)
            m_PropertyOwner = m_Object
        End If
    End Sub

    ''' <summary>
    ''' Writes the current name of the referenced instance back into Object, so a renamed object
    ''' keeps being found; stops at the first reference match and does nothing if none matches.
    ''' </summary>
    Public Sub RefreshObjectName()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Dim d As GraphicsCompositionRenderBase = CType(m_Composition, GraphicsCompositionRenderBase)

            For Z As Integer = 0 To d.Count - 1
                Dim o As GraphicsObject = d.Item(Z)

                If Object.ReferenceEquals(o, m_Object) Then
                    [Object] = o.Name
                    Return
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Walks one dot-separated segment per call, e.g. Position.X reads Position and, if its value
    ''' is a property set, looks up X in it; a vector value is wrapped in GraphicsVectorProperties
    ''' first. A single segment returns its lookup as is, possibly Nothing.
    ''' </summary>
    Private Function GetSubProperty(ByVal o As GraphicsProperties, ByVal path As String) As GraphicsProperty
        If Not String.IsNullOrEmpty(path) Then
            Dim a() As String = path.Split(".")
            Dim p As GraphicsProperty = o.GetProperty(a(0))

            If a.Length = 1 Then
                Return p
            ElseIf p IsNot Nothing AndAlso p.Value IsNot Nothing Then
                If TypeOf (p.Value) Is GraphicsProperties Then
                    ' Cuts the first segment and its dot.
                    path = path.Substring(a(0).Length + 1)
                    Return GetSubProperty(DirectCast(p.Value, GraphicsProperties), path)
                ElseIf TypeOf (p.Value) Is GraphicsVector Then
                    path = path.Substring(a(0).Length + 1)

                    ' A trailing dot leaves an empty remainder, which yields Nothing.
                    If Not String.IsNullOrEmpty(path) Then
                        Dim n As GraphicsVectorProperties = New GraphicsVectorProperties(p)
                        Return GetSubProperty(n, path)
                    End If
                End If
            End If
        End If

        Return Nothing
    End Function

    Public ReadOnly Property CurrentProperty As GraphicsProperty
        Get
            Return m_Property
        End Get
    End Property
End Class
