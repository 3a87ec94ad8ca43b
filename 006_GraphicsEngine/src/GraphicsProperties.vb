''' <summary>
''' Provides features for a graphics object to store properties
''' </summary>
Public MustInherit Class GraphicsProperties
    Inherits GraphicsBase
    Implements IChangeEvent

    ''' <summary>
    ''' Guarded by SyncLock when properties are added, looked up or disposed. GetProperties,
    ''' PropertyCount and PropertyItem read it without the lock.
    ''' </summary>
    Private m_Properties As New Dictionary(Of String, GraphicsProperty)
    Protected m_XMLAttribute As GraphicsXMLAttribute = GraphicsXMLAttribute.GetAttribute(Me)
    ''' <summary>
    ''' Must stay declared after m_XMLAttribute. Field initialisers run in declaration order, and
    ''' this one reads the attribute's TypeName.
    ''' </summary>
    Protected m_TypeName As String = m_XMLAttribute.TypeName
    Private m_Parent As IChangeEvent

    ''' <summary>
    ''' Returns the XML attribute of this class instance
    ''' </summary>
    Public ReadOnly Property XMLAttribute() As GraphicsXMLAttribute
        Get
            Return m_XMLAttribute
        End Get
    End Property

    ''' <summary>
    ''' Occurs when any property value changes
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As GraphicsPropertyEventArgs)

    ''' <summary>
    ''' Assigns a static property value to this object
    ''' </summary>
    Protected Sub AddProperty(ByVal name As String, ByVal value As Object)
        SyncLock m_Properties
            Dim p As New GraphicsProperty(Me, name, value)
            ' Dictionary.Add throws ArgumentException if this name is already registered, so each
            ' name can be added only once per object.
            m_Properties.Add(name, p)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Assigns a dynamic property to this object. i.e a placeholder for an object 
    ''' property that exists as a child of this one
    ''' </summary>
    Protected Sub AddProperty(ByVal name As String, ByVal t As Type)
        SyncLock m_Properties
            Dim p As New GraphicsProperty(Me, name, t)
            ' Same duplicate-name rule as the static overload. The value starts as Nothing until a
            ' child object is assigned.
            m_Properties.Add(name, p)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the property with the supplied name
    ''' </summary>
    Public Function GetProperty(ByVal name As String) As GraphicsProperty
        SyncLock m_Properties
            If m_Properties.ContainsKey(name) = True Then
                Return m_Properties(name)
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value of a named property as a Single
    ''' </summary>
    Public Function GetPropertySingle(ByVal name As String) As Single
        ' The name must be registered. GetProperty returns Nothing for an unknown name, and
        ' reading .Value then throws NullReferenceException. A Nothing value converts to 0.
        Return CType(Me.GetProperty(name).Value, Single)
    End Function

    ''' <summary>
    ''' Sets the value of a named property as a Single
    ''' </summary>
    Public Sub SetPropertySingle(ByVal name As String, ByVal value As Single)
        ' The value goes through GraphicsProperty.Value, so a change event is raised only when it
        ' differs from the current value.
        Me.GetProperty(name).Value = value
    End Sub

    ''' <summary>
    ''' Returns the value of a named property as a GraphicsVector
    ''' </summary>
    Public Function GetPropertVector(ByVal name As String) As GraphicsVector
        Dim o As Object = Me.GetProperty(name).Value
        If o Is Nothing = True Then
            Return Nothing
        Else
            Return CType(o, GraphicsVector)
        End If
    End Function

    ''' <summary>
    ''' Sets the value of a named property as a GraphicsVector
    ''' </summary>
    Public Sub SetPropertyVector(ByVal name As String, ByVal value As GraphicsVector)
        Me.GetProperty(name).Value = value
    End Sub

    ''' <summary>
    ''' Raises the PropertyChanged event to callers
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs)
        ' The parent chain is told first, then this object's own PropertyChanged handlers run.
        ' This level passes e upward unchanged.
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(e)
        End If
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the PropertyChanged event to callers
    ''' </summary>
    Private Sub IChangeEvent_OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        OnPropertyChanged(e)
    End Sub

    ''' <summary>
    ''' Set the parent callback interface for this class instance
    ''' </summary>
    Public Sub SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub

    ''' <summary>
    ''' Raise a PropertyChanged event with sub property support
    ''' </summary>
    Protected Sub OnSubPropertyChanged(ByVal p As GraphicsProperty, ByVal e As GraphicsPropertyEventArgs)
        ' Wraps the child's arguments so GetSourceName yields "p.Name.childName", and Source is
        ' carried over from the child.
        OnPropertyChanged(New GraphicsPropertyEventArgs(p, e))
    End Sub

    ''' <summary>
    ''' Return all the assigned properties on this object
    ''' </summary>
    Public Function GetProperties() As GraphicsProperty()
        ' Returns a new array, so FromXML and ToXML iterate a snapshot rather than the dictionary
        ' itself.
        Return m_Properties.Values.ToArray
    End Function

    ''' <summary>
    ''' Virtue to return a storage composition object to hold dynamic sub properties.
    ''' Can return nothing if sub properties don't require a composition object
    ''' </summary>
    Protected Overridable Function GetCompositionForProperty(ByVal p As GraphicsProperty) As GraphicsCompositionBase
        'Nothing by default
        Return Nothing
    End Function

    ''' <summary>
    ''' Imports properties from the supplied XML node
    ''' </summary>
    Public Overridable Sub FromXML( _
        ByVal n As System.Xml.XmlNode, _
        Optional ByVal excludedProperties() As GraphicsProperty = Nothing, _
        Optional ByVal typeName As String = Nothing)

        'Select the name of the type we're reading from
        If typeName Is Nothing = True Then typeName = m_TypeName

        'Iterate through the current properties
        For Each p As GraphicsProperty In Me.GetProperties

            'Check against exclusion list
            Dim excluded As Boolean = False
            ' Exclusion is by reference identity, so only the exact GraphicsProperty instances of
            ' this object are skipped.
            If excludedProperties Is Nothing = False Then
                For Each e As GraphicsProperty In excludedProperties
                    If ReferenceEquals(e, p) = True Then
                        excluded = True
                        Exit For
                    End If
                Next
            End If
            If excluded = False Then

                'Check if this is another GraphicsProperties derived object
                If p.Type.IsSubclassOf(GetType(GraphicsProperties)) Then

                    'We don't need to specifically check the name,
                    'just attach to the first child element we happen to have
                    Dim en As Xml.XmlNode = n.SelectSingleNode(typeName & "." & p.Name)

                    'Import item if element found with this type
                    If en Is Nothing = False Then
                        ' The nested object lives in an element named "<typeName>.<propertyName>".
                        ' Only its first child node is read, and an empty wrapper leaves the
                        ' current value.
                        Dim xe As Xml.XmlNode = en.ChildNodes(0)
                        If xe Is Nothing = False Then
                            'Create new container child elements
                            ' for composition layers if neccessary
                            Dim c As GraphicsCompositionBase = GetCompositionForProperty(p)
                            ' The child element's name selects the type to create. If that yields
                            ' Nothing, the property keeps its current value.
                            Dim o As GraphicsProperties = GraphicsXML.CreateByName(xe.Name, c)

                            'Configure and import property
                            If o Is Nothing = False Then
                                ' Passing Nothing for typeName makes the child read with its own
                                ' type name, not this object's.
                                o.FromXML(xe, Nothing, Nothing)

                                'If property has been imported from XML 
                                'as a composition layer then extract it
                                If TypeOf o Is GraphicsCompositionLayer Then
                                    ' A composition layer replaces the old value, which is
                                    ' disposed first. The layer gets its owner before
                                    ' ImportObjects reads the element.
                                    Dim d As GraphicsProperties = p.Value
                                    If d Is Nothing = False Then
                                        d.Dispose()
                                    End If
                                    Dim cp As GraphicsCompositionLayer = o
                                    cp.SetOwner(Me)
                                    cp.ImportObjects(xe)
                                End If

                                'Assign property value
                                p.Value = o
                            End If
                        End If
                    End If

                Else
                    'Check for GraphicsPropertiesList
                    If p.Type.Name = GetType(GraphicsPropertiesList).Name Then

                        'Locate the node with this property name
                        Dim en As Xml.XmlNode = n.SelectSingleNode(typeName & "." & p.Name)

                        'Import item if element found with this type
                        If en Is Nothing = False Then

                            'Create new container child elements
                            ' for composition layers if neccessary
                            Dim c As GraphicsCompositionBase = GetCompositionForProperty(p)
                            ' Matched by type name rather than by Type identity. A fresh list is
                            ' always built from the element, replacing any existing list rather
                            ' than merging into it.
                            Dim l As New GraphicsPropertiesList
                            l.FromXML(en, c)
                            p.Value = l

                        End If
                    Else
                        'Assume it is a normal property value
                        Dim a As Xml.XmlAttribute = n.Attributes.GetNamedItem(p.Name)
                        ' Plain values come from an attribute on this element named after the
                        ' property. A missing attribute leaves the current value, which matches
                        ' how ToXML omits defaults.
                        If a Is Nothing = False Then
                            Dim t As Type = p.Type
                            ' The text is parsed as the property's declared Type, so it must be in
                            ' the form GraphicsXML.ObjectToString produces.
                            p.Value = GraphicsXML.CreateFromString(t, a.InnerText)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Export property values to XML
    ''' </summary>
    Public Overridable Function ToXML( _
        ByVal x As System.Xml.XmlDocument, _
        Optional ByVal flags As GraphicsXMLFlags = GraphicsXMLFlags.None) As System.Xml.XmlNode

        'Create the container node
        Dim n As Xml.XmlNode = x.CreateElement(m_TypeName)

        'Check if forcing output of default values
        Dim force As Boolean = False
        ' True only when the IncludeDefault bit is set, because ORing in a bit already
        ' present leaves flags unchanged. For example, None Or IncludeDefault differs from
        ' None, so force stays False.
        If flags = (flags Or GraphicsXMLFlags.IncludeDefault) Then
            force = True
        End If

        'Iterate through our current set of properties
        For Each p As GraphicsProperty In GetProperties()

            'Add if property is a non default value
            'or is marked as always included
            If force = True OrElse p.IsDefault = False Then

                'Check for a valid static value
                Dim v As Object = p.StaticValue
                ' Only StaticValue is written, so a value supplied by an active change source is
                ' never saved. A Nothing value produces no output at all.
                If v Is Nothing = False Then

                    'Check for nested GraphicsProperties
                    If TypeOf v Is GraphicsProperties Then

                        'Create a wrapper for this object tagged
                        ' with this property name
                        Dim wrapper As Xml.XmlNode = x.CreateElement(m_TypeName & "." & p.Name)

                        'Insert object into wrapper
                        Dim en As Xml.XmlNode = CType(v, GraphicsProperties).ToXML(x, flags)
                        ' The wrapper name "<type>.<property>" matches the path FromXML selects.
                        ' Flags pass down, so nested objects follow the same default rule.
                        wrapper.AppendChild(en)

                        'Only add wrapper to parent
                        'if something was actually exported
                        If en.Attributes.Count > 0 Or en.ChildNodes.Count > 0 Or force = True Then
                            ' Added only if the nested element carries attributes or children, or
                            ' when forcing, so an all-default child leaves no empty wrapper.
                            n.AppendChild(wrapper)
                        End If
                    Else
                        'Check for property list
                        If TypeOf v Is GraphicsPropertiesList Then

                            'Create sub-list with full sub-type name
                            Dim en As Xml.XmlNode = CType(v, GraphicsPropertiesList).ToXML(x, m_TypeName & "." & p.Name)

                            'Only add if actually exported anything
                            If en.Attributes.Count > 0 Or en.ChildNodes.Count > 0 Or force = True Then
                                ' The list element uses the same "<type>.<property>" name that the
                                ' list branch of FromXML selects.
                                n.AppendChild(en)
                            End If

                        Else
                            Dim a As Xml.XmlAttribute
                            'Export property as XML attribute
                            a = x.CreateAttribute(p.Name)
                            ' Must round-trip with GraphicsXML.CreateFromString, which FromXML
                            ' calls with the property's Type.
                            a.InnerText = GraphicsXML.ObjectToString(v)
                            n.Attributes.Append(a)
                        End If
                    End If

                End If
            End If
        Next

        Return n

    End Function

    ''' <summary>
    ''' Returns the number of properties currently set
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Public ReadOnly Property PropertyCount() As Integer
        Get
            Return m_Properties.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns a property at the specified index
    ''' </summary>
    <System.ComponentModel.Browsable(False)> _
    Default Public ReadOnly Property PropertyItem(ByVal index As Integer) As GraphicsProperty
        Get
            ' Position follows the dictionary's enumeration order of values. The equality operator
            ' relies on this when it pairs properties by index.
            Return m_Properties.Values(index)
        End Get
    End Property

    ''' <summary>
    ''' Test for inequality
    ''' </summary>
    Public Overloads Shared Operator <>( _
            ByVal x As GraphicsProperties, _
            ByVal y As GraphicsProperties) As Boolean
        If x = y Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Test for equality
    ''' </summary>
    Public Overloads Shared Operator =( _
            ByVal x As GraphicsProperties, _
            ByVal y As GraphicsProperties) As Boolean
        ' Two Nothing operands are equal; exactly one Nothing operand makes them unequal.
        If x Is Nothing = True And y Is Nothing = True Then
            Return True
        ElseIf x Is Nothing = True And y Is Nothing = False Then
            Return False
        ElseIf y Is Nothing = True And x Is Nothing = False Then
            Return False
        Else
            'Test if both have the same number of properties
            If x.PropertyCount = y.PropertyCount Then

                'Iterate through all our properties
                For a As Integer = 0 To x.PropertyCount - 1

                    'Check if counterpart property is equal
                    Dim c As GraphicsProperty = x.PropertyItem(a)
                    Dim d As GraphicsProperty = y.PropertyItem(a)
                    ' Pairs properties by position, so equal objects need the same properties in
                    ' the same order. Each pair compares name and current Value.
                    If c <> d Then Return False

                Next
                Return True
            Else
                Return False
            End If
        End If
    End Operator

    ''' <summary>
    ''' Ensure all properties are disposed
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        ' Every property is disposed before the dictionary is emptied, and base disposal runs
        ' last.
        SyncLock m_Properties
            For Each p As GraphicsProperty In m_Properties.Values
                p.Dispose()
            Next
            m_Properties.Clear()
        End SyncLock
        MyBase.DisposeInternal()
    End Sub

End Class
