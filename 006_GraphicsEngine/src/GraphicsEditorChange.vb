' Records editor changes so they can be undone and replayed. GraphicsEditorChangeObject captures a
' property value, an object's full XML with its z-index, or a previous name. It keeps object and
' property names rather than instances, so Apply re-resolves the current object. When a redo
' recorder is passed, Apply registers the inverse change with it as well as restoring the captured
' state. GraphicsEditorChangeSet groups changes into one step and applies them newest-first.
' GraphicsEditorChangeStoryboard does the same for animation builders, keyed by event item, object
' name and index.
Imports System.Xml
Imports System.Collections.Generic

#Region " GraphicsEditorChange "
''' <summary>
''' HasChanged tells whether applying this change would alter anything; Apply restores the captured
''' state and, when redo is not Nothing, records the opposite change there.
''' </summary>
Public MustInherit Class GraphicsEditorChange
    Inherits GraphicsBase


    Public MustOverride ReadOnly Property [HasChanged]() As Boolean
    Public MustOverride Sub Apply(ByVal redo As GraphicsEditorUndo)

    ''' <summary>
    ''' Set by each subclass constructor to the affected object's name; GetFriendlyName joins these
    ''' names.
    ''' </summary>
    Protected m_Name As String

    Public ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Protected Sub New()
    End Sub

End Class
#End Region

#Region " GraphicsEditorChangeObject "
''' <summary>
''' Which restore path Apply takes is chosen by m_Type; the two property constructors never assign
''' it, so it keeps the enum's default value.
''' </summary>
Public Class GraphicsEditorChangeObject
    Inherits GraphicsEditorChange


    ''' <summary>
    ''' Object and property are held by name against the root composition; RefreshObject and
    ''' RefreshProperty are called before each use to get the current instances.
    ''' </summary>
    Private m_Property As GraphicsPropertyReferenceImpl
    Private m_Composition As GraphicsCompositionRenderBase
    ''' <summary>
    ''' Set only when the object's composition is owned by a layer, so GetComposition can reach that
    ''' nested composition again.
    ''' </summary>
    Private m_Layer As GraphicsObjectReference
    ''' <summary>
    ''' Holds, depending on m_Type, the property value to restore, an XmlNode undo snapshot from
    ''' CreateUndoXML, or the object's previous name.
    ''' </summary>
    Private m_Value As Object

    Private m_Type As GraphicsEditorChangeType

    ''' <summary>
    ''' Index and instance of the object most recently re-created by a RemoveObject restore.
    ''' </summary>
    Private m_ZIndex As Integer = 0
    Private m_ZObject As GraphicsObject = Nothing

    ''' <summary>
    ''' Snapshots the property's current static value as the value to restore; a property name that
    ''' does not resolve raises GraphicsException.
    ''' </summary>
    Public Sub New(ByVal o As GraphicsObject, ByVal propertyName As String)
        SetFromProperty(o, propertyName)
        If m_Property.CurrentProperty Is Nothing Then
            Throw New GraphicsException("Invalid Property: " + propertyName)
        End If
        m_Value = m_Property.CurrentProperty.StaticValue
        m_Name = o.Name
    End Sub

    ''' <summary>
    ''' Both references are anchored to the root composition. When the object lives inside a layer's
    ''' composition, the layer's name is also kept so that later lookups can find the nested
    ''' composition.
    ''' </summary>
    Private Sub SetFromProperty(ByVal o As GraphicsObject, ByVal p As String)
        m_Composition = o.OwnerComposition.GetRootComposition
        m_Property = New GraphicsPropertyReferenceImpl(m_Composition)
        m_Property.Object = o.Name
        m_Property.Property = p

        Dim l As LayerObject = o.OwnerComposition.GetOwner
        If l IsNot Nothing Then
            m_Layer = New GraphicsObjectReferenceImpl(m_Composition)
            m_Layer.Object = l.Name
        End If
    End Sub

    ''' <summary>
    ''' Re-resolves the layer on every call, so a layer replaced since capture is still found by
    ''' name; without a layer the root composition is used.
    ''' </summary>
    Private Function GetComposition() As GraphicsCompositionRenderBase
        If m_Layer IsNot Nothing Then
            m_Layer.RefreshObject()
            Return CType(m_Layer.CurrentObject, LayerObject).Composition
        Else
            Return m_Composition
        End If
    End Function

    ''' <summary>
    ''' Stores the given value as the one to restore, without checking that the property resolves.
    ''' </summary>
    Public Sub New(ByVal o As GraphicsObject, ByVal p As String, ByVal value As Object)
        SetFromProperty(o, p)
        m_Value = value
        m_Name = o.Name
    End Sub

    ''' <summary>
    ''' Passes Nothing as the property name, so only the object is referenced. For remove, update,
    ''' move and change, the value argument is discarded and an XML snapshot is taken. For rename,
    ''' the Name property's PreviousValue is stored, so this must be called after the rename. Every
    ''' other type keeps the passed value.
    ''' </summary>
    Public Sub New(ByVal o As GraphicsObject, ByVal t As GraphicsEditorChangeType, ByVal value As Object)
        SetFromProperty(o, Nothing)
        m_Type = t
        m_Value = value
        m_Name = o.Name
        If t = GraphicsEditorChangeType.RemoveObject Or
           t = GraphicsEditorChangeType.UpdateObject Or
           t = GraphicsEditorChangeType.MoveObject Or
           t = GraphicsEditorChangeType.ChangeObject Then
            m_Value = CreateUndoXML(o)
        ElseIf t = GraphicsEditorChangeType.RenameObject Then
            Dim p As GraphicsProperty = o.GetProperty("Name")
            m_Value = p.PreviousValue
        End If
    End Sub

    ''' <summary>
    ''' Wraps the object's full XML in an undo element with an index attribute. For example, an
    ''' object at ZIndex 3 gives an undo element with index="3" and one child. Apply reads that
    ''' attribute and ChildNodes(0).
    ''' </summary>
    Private Function CreateUndoXML(ByVal o As GraphicsObject) As XmlNode
        Dim doc As New XmlDocument
        Dim n As XmlNode
        n = doc.CreateElement("undo")

        Dim na As XmlNode
        na = doc.CreateAttribute("index")
        na.InnerText = CStr(o.ZIndex)
        n.Attributes.Append(na)

        Dim objNode As XmlNode = o.ToXML(doc, GraphicsXMLFlags.IncludeAll)
        n.AppendChild(objNode)
        doc.AppendChild(n)
        Return n
    End Function

    Public Function GetObject() As GraphicsObject
        If m_Property IsNot Nothing Then
            m_Property.RefreshObject()
            Return m_Property.CurrentObject
        End If
        Return Nothing
    End Function

    Private Sub RefreshProperty()
        If m_Property IsNot Nothing Then
            m_Property.RefreshObject()
            m_Property.RefreshProperty()
        End If
    End Sub

    ''' <summary>
    ''' PropertyValue compares the live static value with the captured one. ChangeObject
    ''' re-serializes the object and compares OuterXml strings, which also include the index
    ''' attribute, so a z-order-only difference counts. Every other type reports True.
    ''' </summary>
    Public Overrides ReadOnly Property [HasChanged]() As Boolean
        Get
            Select Case m_Type
                Case GraphicsEditorChangeType.PropertyValue
                    RefreshProperty()
                    If m_Property IsNot Nothing AndAlso
                     m_Property.CurrentProperty IsNot Nothing AndAlso
                     Not GraphicsProperty.ValueEquals(m_Property.CurrentProperty.StaticValue, m_Value) Then
                        Return True
                    End If
                    Return False
                Case GraphicsEditorChangeType.ChangeObject
                    Dim old As XmlNode = m_Value
                    Dim newValue As XmlNode = CreateUndoXML(GetObject)
                    If (old.OuterXml <> newValue.OuterXml) Then
                        Return True
                    End If
                    Return False
                Case Else
                    Return True
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Refreshes first so o and p are the current instances; either can be Nothing, and each branch
    ''' checks before use.
    ''' </summary>
    Public Overrides Sub Apply(ByVal redo As GraphicsEditorUndo)
        RefreshProperty()
        Dim o As GraphicsObject = Nothing
        Dim p As GraphicsProperty = Nothing
        If m_Property IsNot Nothing Then
            o = m_Property.CurrentObject
            p = m_Property.CurrentProperty
        End If

        Select Case m_Type
            ' Undoing an add records a RemoveObject before removing the object. That constructor
            ' snapshots the XML, z-index and owner composition, which must still be present at
            ' that point.
            Case GraphicsEditorChangeType.AddObject
                If o IsNot Nothing Then
                    If redo IsNot Nothing Then
                        redo.Add(o, GraphicsEditorChangeType.RemoveObject)
                    End If
                    Dim c As GraphicsCompositionRenderBase = o.OwnerComposition
                    If c IsNot Nothing Then
                        c.Remove(o, False, False)
                    End If
                End If
            ' These paths use GetComposition because the object may no longer exist; nothing
            ' happens when the snapshot lacks an index attribute.
            Case GraphicsEditorChangeType.RemoveObject, GraphicsEditorChangeType.MoveObject
                Dim c As GraphicsCompositionRenderBase = GetComposition()
                If c IsNot Nothing Then
                    Dim xml As XmlNode = m_Value
                    Dim z As XmlNode = xml.Attributes.GetNamedItem("index")
                    If z IsNot Nothing Then
                        If m_Type = GraphicsEditorChangeType.RemoveObject Then
                            Try
                                ' Duplicate names are allowed only while the object is re-created;
                                ' Finally resets the shared flag even if loading or inserting
                                ' throws.
                                GraphicsCompositionRenderBase.AllowDuplicateNames = True
                                Dim objNode As XmlNode = xml.ChildNodes(0)
                                ' The object type comes from the snapshot child's element name.
                                ' Its XML is loaded and it is inserted back at the saved index,
                                ' e.g. index="3" gives Insert(3, o).
                                o = CType(GraphicsXML.CreateByName(objNode.Name, c), GraphicsObject)
                                o.FromXML(objNode, Nothing, Nothing)
                                m_ZIndex = CInt(z.InnerText)
                                m_ZObject = o
                                c.Insert(m_ZIndex, m_ZObject, False)
                                If redo IsNot Nothing Then
                                    redo.Add(m_ZObject, GraphicsEditorChangeType.AddObject)
                                End If
                            Finally
                                GraphicsCompositionRenderBase.AllowDuplicateNames = False
                            End Try
                        Else
                            ' The redo entry is recorded before ZIndex changes, so its snapshot
                            ' holds the index being replaced.
                            If redo IsNot Nothing Then
                                redo.Add(o, GraphicsEditorChangeType.MoveObject)
                            End If
                            o.ZIndex = CInt(z.InnerText)
                        End If
                    End If
                End If
            ' Update and ChangeObject restore the same way: snapshot the current state for redo,
            ' then reload the saved child XML into the live object; they differ only in
            ' HasChanged.
            Case GraphicsEditorChangeType.UpdateObject
                If o IsNot Nothing Then
                    Dim xml As XmlNode = CType(m_Value, XmlNode).ChildNodes(0)
                    If redo IsNot Nothing Then
                        redo.Add(o, GraphicsEditorChangeType.UpdateObject)
                    End If
                    o.FromXML(xml, Nothing, Nothing)
                End If
            Case GraphicsEditorChangeType.ChangeObject
                If o IsNot Nothing Then
                    Dim xml As XmlNode = CType(m_Value, XmlNode).ChildNodes(0)
                    If redo IsNot Nothing Then
                        redo.Add(o, GraphicsEditorChangeType.ChangeObject)
                    End If
                    o.FromXML(xml, Nothing, Nothing)
                End If
            ' The name is assigned before recording redo because the RenameObject constructor
            ' reads the Name property's PreviousValue. References are then updated only when the
            ' root is a GraphicsComposition.
            Case GraphicsEditorChangeType.RenameObject
                If o IsNot Nothing Then
                    Dim old As String = o.Name
                    Dim newName As String = CStr(m_Value)
                    o.Name = newName
                    If redo IsNot Nothing Then
                        redo.Add(o, GraphicsEditorChangeType.RenameObject)
                    End If
                    If m_Composition IsNot Nothing AndAlso
                       TypeOf m_Composition Is GraphicsComposition Then
                        CType(m_Composition, GraphicsComposition).UpdateReferences(old, newName)
                    End If
                End If
            Case Else
                ' Property change: redo is recorded with the current value before SetValue writes
                ' the captured one back.
                If o IsNot Nothing And p IsNot Nothing Then
                    If redo IsNot Nothing Then
                        redo.Add(o, m_Property.Property)
                    End If
                    p.SetValue(m_Value, Nothing, False)
                End If
        End Select

    End Sub

End Class
#End Region

#Region " GraphicsEditorChangeSet "
''' <summary>
''' One user-level undo step made of several changes, plus a description used in its display name.
''' </summary>
Public Class GraphicsEditorChangeSet
    Inherits GraphicsBase

    Private m_Changes As New List(Of GraphicsEditorChange)
    Private m_Description As String

    Public Sub Add(ByVal c As GraphicsEditorChange)
        m_Changes.Add(c)
    End Sub

    Public ReadOnly Property Description() As String
        Get
            Return m_Description
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any change reports a difference; an empty set returns False.
    ''' </summary>
    Public Function HasChanged() As Boolean
        If m_Changes.Count > 0 Then
            For Each c As GraphicsEditorChange In m_Changes
                If c.HasChanged Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Applied newest-first, so changes [A, B, C] run as C, B, A. Later edits are reverted before
    ''' the earlier ones they were built on, and redo receives the inverses in that order.
    ''' </summary>
    Public Sub Apply(ByVal redo As GraphicsEditorUndo)
        Dim index As Integer
        For index = m_Changes.Count - 1 To 0 Step -1
            Dim c As GraphicsEditorChange = m_Changes(index)
            c.Apply(redo)
        Next
    End Sub

    ''' <summary>
    ''' Change names are joined with trailing spaces, e.g. "Move" with "Box" and "Circle" gives
    ''' "Move (Box Circle )"; with no changes only the description is returned.
    ''' </summary>
    Public Function GetFriendlyName() As String
        Dim b As New System.Text.StringBuilder
        For Each c As GraphicsEditorChange In m_Changes
            b.Append(c.Name + " ")
        Next
        If b.Length > 0 Then
            Return m_Description + " (" + b.ToString + ")"
        Else
            Return m_Description
        End If
    End Function

    ''' <summary>
    ''' Only object changes whose object still resolves are listed; storyboard changes are skipped.
    ''' </summary>
    Public ReadOnly Property Objects() As GraphicsObject()
        Get
            Dim objectList As New List(Of GraphicsObject)
            For Each c As GraphicsEditorChange In m_Changes
                If TypeOf c Is GraphicsEditorChangeObject Then
                    Dim obj As GraphicsObject = CType(c, GraphicsEditorChangeObject).GetObject
                    If obj IsNot Nothing Then
                        objectList.Add(obj)
                    End If
                End If
            Next
            Return objectList.ToArray
        End Get
    End Property

    Public Sub New(ByVal desc As String)
        m_Description = desc
    End Sub

End Class
#End Region

#Region " GraphicsEditorChangeStoryboard "
''' <summary>
''' Undo record for one animation builder at an index in an event's storyboard, keeping the
''' builder's type name and XML.
''' </summary>
Public Class GraphicsEditorChangeStoryboard
    Inherits GraphicsEditorChange

    Private m_EventItem As GraphicsEventItem
    Private m_Index As Integer
    Private m_Composition As GraphicsComposition
    Private m_ChangeType As GraphicsEditorChangeStoryboardType
    Private m_BuildType As String
    Private m_XML As XmlNode

    ''' <summary>
    ''' Snapshots the builder at that index if one exists. Otherwise m_BuildType and m_XML stay
    ''' Nothing, which the Add branch of Apply checks.
    ''' </summary>
    Public Sub New(ByVal c As GraphicsComposition, ByVal objectName As String, ByVal et As GraphicsEventItem, ByVal index As Integer, ByVal st As GraphicsEditorChangeStoryboardType)
        m_Name = objectName
        m_Index = index
        m_Composition = c
        m_EventItem = et
        m_ChangeType = st

        Dim b As GraphicsAnimationBuilder = GetBuilder()
        If b IsNot Nothing Then
            m_BuildType = b.XMLAttribute.TypeName
            Dim xmlDoc As New XmlDocument
            m_XML = b.ToXML(xmlDoc, GraphicsXMLFlags.IncludeDefault)
        End If

    End Sub

    ''' <summary>
    ''' The storyboard for the event item is looked up on every call, and the builder is found by
    ''' object name and index.
    ''' </summary>
    Private Function GetBuilder() As GraphicsAnimationBuilder
        Return m_Composition.GetStoryboard(m_EventItem).GetAnimationBuilderByIndex(m_Name, m_Index)
    End Function

    Public Overrides ReadOnly Property [HasChanged]() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides Sub Apply(ByVal redo As GraphicsEditorUndo)
        Dim s As GraphicsStoryboard = m_Composition.GetStoryboard(m_EventItem)
        If s IsNot Nothing Then
            Select Case m_ChangeType
                ' Records the builder's current state for redo, then loads the saved XML back into
                ' the same builder.
                Case GraphicsEditorChangeStoryboardType.Update
                    Dim b As GraphicsAnimationBuilder = GetBuilder()
                    If b IsNot Nothing Then
                        If redo IsNot Nothing Then
                            redo.Add(m_Composition, m_Name, m_EventItem, m_Index, GraphicsEditorChangeStoryboardType.Update)
                        End If
                        b.FromXML(m_XML, Nothing, Nothing)
                    End If
                ' Undoing a removal creates a builder of the saved type, loads the saved XML and
                ' puts it back at its index; redo is recorded as Add.
                Case GraphicsEditorChangeStoryboardType.Remove
                    Dim b As GraphicsAnimationBuilder = s.Create(m_BuildType)
                    If b IsNot Nothing Then
                        If redo IsNot Nothing Then
                            redo.Add(m_Composition, m_Name, m_EventItem, m_Index, GraphicsEditorChangeStoryboardType.Add)
                        End If
                        b.FromXML(m_XML, Nothing, Nothing)
                        s.SetAnimationBuilderByIndex(m_Index, b)
                    End If
                ' Redo is recorded first, so its snapshot holds the builder now at the index. The
                ' slot is then refilled from the saved XML, or, if none was captured, with a
                ' builder created by the type name "None" for this object.
                Case GraphicsEditorChangeStoryboardType.Add
                    If redo IsNot Nothing Then
                        redo.Add(m_Composition, m_Name, m_EventItem, m_Index, GraphicsEditorChangeStoryboardType.Remove)
                    End If
                    If m_XML IsNot Nothing Then
                        Dim b As GraphicsAnimationBuilder = s.Create(m_BuildType)
                        If b IsNot Nothing Then
                            b.FromXML(m_XML, Nothing, Nothing)
                            s.SetAnimationBuilderByIndex(m_Index, b)
                        End If
                    Else
                        Dim b As GraphicsAnimationBuilder = s.Create("None")
                        If b IsNot Nothing Then
                            b.Object = m_Name
                            s.SetAnimationBuilderByIndex(m_Index, b)
                        End If
                    End If
            End Select
        End If
    End Sub

End Class
#End Region
