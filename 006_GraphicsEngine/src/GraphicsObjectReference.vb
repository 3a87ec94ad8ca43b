''' <summary>
''' Resolves objects of the owning composition by name, storing the names as lines of one text
''' property. AddObject and RemoveObject parse that text into a list, edit it and write it back. The
''' change reaches OnPropertyChanged, which calls RefreshObject to resolve the names again against
''' the composition. Resolution yields either a single object or an array, depending on
''' m_MultipleObjectsSupported. Only a GraphicsCompositionRenderBase composition can resolve
''' anything. The two attributed subclasses at the end add no behaviour of their own.
''' </summary>
Public Class GraphicsObjectReference
    Inherits GraphicsCompositionProperties

    Public Const OBJECT_PROPERTY As String = "Object"

    Protected m_Object As GraphicsObject
    Protected m_Objects() As GraphicsObject
    ''' <summary>
    ''' False by default, so RefreshObject fills CurrentObject; a subclass that sets it True gets
    ''' CurrentObjects instead.
    ''' </summary>
    Protected m_MultipleObjectsSupported As Boolean = False

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)

        AddProperty(OBJECT_PROPERTY, "")
    End Sub

    Public Property [Object]() As String
        Get
            Return CType(GetProperty(OBJECT_PROPERTY).Value, String)
        End Get
        Set(ByVal value As String)
            GetProperty(OBJECT_PROPERTY).Value = value
        End Set
    End Property

    ''' <summary>
    ''' Does nothing for a name already present, so the property is not rewritten.
    ''' </summary>
    Public Sub AddObject(ByVal szName As String)
        Dim l As List(Of String) = GetObjectNamesInternal()
        If Not l.Contains(szName) Then
            l.Add(szName)

            [Object] = BuildObjectsString(l)
        End If
    End Sub

    ''' <summary>
    ''' Joins names with a line break between them but not after the last, e.g. A and B give A, a
    ''' line break, then B; an empty list gives Nothing, which clears the property.
    ''' </summary>
    Private Function BuildObjectsString(ByVal l As List(Of String)) As String
        If l.Count > 0 Then
            Dim ls As New Text.StringBuilder()

            For z As Integer = 0 To l.Count - 1
                If z = l.Count - 1 Then
                    ls.Append(l(z))
                Else
                    ls.AppendLine(l(z))
                End If
            Next

            Return ls.ToString()
        Else
            Return Nothing
        End If
    End Function

    Public Sub RemoveObject(ByVal szName As String)
        Dim l As List(Of String) = GetObjectNamesInternal()
        ' Remove drops only the first matching line.
        If l.Contains(szName) Then
            l.Remove(szName)

            [Object] = BuildObjectsString(l)
        End If
    End Sub

    Protected Function GetObjectNamesInternal() As List(Of String)
        Dim d As List(Of String) = New List(Of String)

        Dim s As String = [Object]
        ' Empty lines are skipped, so blank or trailing line breaks in the stored text add no
        ' names.
        If Not String.IsNullOrEmpty(s) Then
            Using sr As IO.StringReader = New IO.StringReader(s)
                While True
                    Dim a As String = sr.ReadLine()

                    If a Is Nothing Then
                        Exit While
                    End If

                    If Not String.IsNullOrEmpty(a) Then
                        d.Add(a)
                    End If
                End While
            End Using
        End If

        Return d
    End Function

    Public Function GetObjectNames() As List(Of String)
        Return GetObjectNamesInternal()
    End Function

    Public ReadOnly Property CurrentObject As GraphicsObject
        Get
            Return m_Object
        End Get
    End Property

    Public ReadOnly Property CurrentObjects As GraphicsObject()
        Get
            Return m_Objects
        End Get
    End Property

    ''' <summary>
    ''' Passes the whole property text to FindObject as one name, without splitting it into lines.
    ''' </summary>
    Protected Function GetObject() As GraphicsProperties
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Dim s As String = [Object]
            If Not String.IsNullOrEmpty(s) Then
                Return CType(m_Composition, GraphicsCompositionRenderBase).FindObject(s)
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing when the composition cannot resolve or no names are set, but an empty array
    ''' when names are set and none is found. Names FindObject cannot match are dropped, e.g. A and
    ''' B with only B present give a one-element array.
    ''' </summary>
    Protected Function GetObjects() As GraphicsObject()
        If m_Composition IsNot Nothing AndAlso TypeOf m_Composition Is GraphicsCompositionRenderBase Then
            Dim s As String = [Object]
            If Not String.IsNullOrEmpty(s) Then
                Dim d As GraphicsCompositionRenderBase = CType(m_Composition, GraphicsCompositionRenderBase)

                Dim p As List(Of GraphicsObject) = New List(Of GraphicsObject)

                Using sr As IO.StringReader = New IO.StringReader(s)
                    While True
                        Dim a As String = sr.ReadLine()

                        If a Is Nothing Then
                            Exit While
                        End If

                        If Not String.IsNullOrEmpty(a) Then
                            Dim o As GraphicsObject = d.FindObject(a)
                            If o IsNot Nothing Then
                                p.Add(o)
                            End If
                        End If
                    End While
                End Using

                Return p.ToArray()
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves the object again before passing the change on to the base, so later handling sees
    ''' the new cached object.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        If e.Property.Name = OBJECT_PROPERTY Then
            RefreshObject()
        End If

        MyBase.OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Updates only the cache that matches the mode; the other keeps whatever it last held.
    ''' </summary>
    Public Sub RefreshObject()
        If m_MultipleObjectsSupported Then
            m_Objects = GetObjects()
        Else
            m_Object = CType(GetObject(), GraphicsObject)
        End If
    End Sub
End Class

''' <summary>
''' Concrete forms of the two reference classes, tagged with the element names used by the XML
''' attribute; they only forward the composition to their bases.
''' </summary>
<GraphicsXMLAttribute("PropertyReference", False)> _
Public Class GraphicsPropertyReferenceImpl
    Inherits GraphicsPropertyReference

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class

<GraphicsXMLAttribute("ObjectReference", False)> _
Public Class GraphicsObjectReferenceImpl
    Inherits GraphicsObjectReference

    Public Sub New(ByVal c As GraphicsCompositionBase)
        MyBase.New(c)
    End Sub
End Class
