''' <summary>
''' A list object for derived GraphicsProperties values supporting
''' List operations, cloning, sync locking and utilities to convert
''' to and from XML
''' </summary>
Public Class GraphicsPropertiesList
    Inherits GraphicsBase
    Implements ICloneable
    Implements IChangeEvent

    Private m_Parent As IChangeEvent
    ''' <summary>
    ''' None of this class's own methods take this lock. Callers that need exclusive access lock
    ''' SyncRoot themselves.
    ''' </summary>
    Private m_Sync As New GraphicsLock
    Private m_Properties As New List(Of GraphicsProperties)

    ''' <summary>
    ''' Obtain a synchronization lock for this object
    ''' </summary>
    Public ReadOnly Property SyncRoot() As GraphicsLock
        Get
            Return m_Sync
        End Get
    End Property

    ''' <summary>
    ''' Call property changed for the parent object
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal e As GraphicsPropertyEventArgs) Implements IChangeEvent.OnPropertyChanged
        If m_Parent Is Nothing = False Then
            m_Parent.OnPropertyChanged(e)
        End If
    End Sub

    ''' <summary>
    ''' Assign our parent callback object
    ''' </summary>
    Private Sub SetParent(ByVal e As IChangeEvent) Implements IChangeEvent.SetParent
        m_Parent = e
    End Sub

    ''' <summary>
    ''' Add a property and connect up the parent
    ''' </summary>
    Public Sub Add(ByVal p As GraphicsProperties)
        ' Setting the parent makes the item's changes bubble up through this list. The list's own
        ' change is reported with Nothing arguments, so parents must accept a Nothing e.
        m_Properties.Add(p)
        p.SetParent(Me)
        OnPropertyChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Insert a property at a specified index and
    ''' connect up the parent
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal p As GraphicsProperties)
        m_Properties.Insert(index, p)
        p.SetParent(Me)
        OnPropertyChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Move a property to a specified index
    ''' </summary>
    Public Sub Move(ByVal p As GraphicsProperties, ByVal toIndex As Integer)
        ' toIndex is a position after removal: for [A, B, C], Move(A, 2) gives [B, C, A]. The
        ' parent link is left unchanged.
        m_Properties.Remove(p)
        m_Properties.Insert(toIndex, p)
        OnPropertyChanged(Nothing)
    End Sub

    ''' <summary>
    ''' Returns the number of items in this list
    ''' </summary>
    Public ReadOnly Property Count() As Integer
        Get
            Return m_Properties.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns an item at the specified index
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As GraphicsProperties
        Get
            Return m_Properties.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Remove the specified item
    ''' </summary>
    Public Sub Remove(ByVal p As GraphicsProperties)
        ' The list owns its items. The parent link is cleared before the change is reported, and
        ' the item is disposed last.
        m_Properties.Remove(p)
        p.SetParent(Nothing)
        OnPropertyChanged(Nothing)
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Remove the item at the specified index
    ''' </summary>
    Public Sub RemoveAt(ByVal i As Integer)
        ' An index at or past the end is ignored.
        If m_Properties.Count > i Then
            Dim p As GraphicsProperties = m_Properties(i)
            m_Properties.RemoveAt(i)
            p.SetParent(Nothing)
            OnPropertyChanged(Nothing)
            p.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Clear the list
    ''' </summary>
    Public Sub Clear()
        If m_Properties Is Nothing = False Then
            ' Disposes every item without clearing their parent links or reporting a change.
            For Each p As GraphicsProperties In m_Properties
                p.Dispose()
            Next
            m_Properties.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Query if an item is the list
    ''' </summary>
    Public Function Contains(ByVal p As GraphicsProperties) As Boolean
        Return m_Properties.Contains(p)
    End Function

    ''' <summary>
    ''' Import the list collection from XML
    ''' </summary>
    Public Sub FromXML(ByVal n As System.Xml.XmlNode, ByVal c As GraphicsCompositionBase)

        'Iterate through all child nodes
        For Each xn As System.Xml.XmlNode In n.ChildNodes

            'Create a new item
            Dim pn As GraphicsProperties = GraphicsXML.CreateByName(xn.Name, c)
            If pn Is Nothing = False Then
                'Import
                pn.FromXML(xn, Nothing, Nothing)
                'Assign
                Add(pn)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Export the list to XML
    ''' </summary>
    Public Overridable Function ToXML(ByVal x As System.Xml.XmlDocument, ByVal name As String) As System.Xml.XmlNode
        'Create a new node
        Dim n As Xml.XmlNode = x.CreateElement(name)

        'Export each item to XML and add as child node
        For Each pn As GraphicsProperties In m_Properties
            ' Items export with default flags, so their default-valued properties are omitted.
            Dim cn As Xml.XmlNode = pn.ToXML(x)
            n.AppendChild(cn)
        Next

        'Return node
        Return n
    End Function

    ''' <summary>
    ''' Create an array of items of a specific type
    ''' </summary>
    Public Function ToArray(Of T)()

        Dim items As New List(Of T)

        'Add each item as specific type
        For a As Integer = 0 To m_Properties.Count - 1
            Dim o As Object = m_Properties(a)
            ' Every item must be a T; otherwise CType throws InvalidCastException.
            items.Add(CType(o, T))
        Next

        'Return referenced array
        Return items.ToArray

    End Function

    ''' <summary>
    ''' Test for inequality
    ''' </summary>
    Public Overloads Shared Operator <>(ByVal x As GraphicsPropertiesList, ByVal y As GraphicsPropertiesList) As Boolean
        If x = y Then
            Return False
        Else
            Return True
        End If
    End Operator

    ''' <summary>
    ''' Test for equality
    ''' </summary>
    Public Overloads Shared Operator =(ByVal x As GraphicsPropertiesList, ByVal y As GraphicsPropertiesList) As Boolean
        ' Both lists must be non-Nothing. Items are compared by position.
        If x.Count = y.Count Then
            'Check abs values
            For a As Integer = 0 To x.Count - 1
                'Check items are equal
                Dim p As GraphicsProperties = x(a)
                Dim q As GraphicsProperties = y(a)
                If p <> q Then Return False
            Next
            Return True
        Else
            Return False
        End If
    End Operator

    ''' <summary>
    ''' Clone the list and all items within, if they are cloneable
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim n As New GraphicsPropertiesList
        ' The copy reports to the same parent as this list.
        n.SetParent(m_Parent)

        If m_Properties.Count > 0 Then
            'Iterate
            For Each p As GraphicsProperties In m_Properties
                ' Non-cloneable items are shared by reference and keep this list as their parent,
                ' so clearing or disposing either list disposes them for both.
                If TypeOf p Is ICloneable = True Then
                    'Clone
                    Dim cp As GraphicsProperties = CType(CType(p, ICloneable).Clone, GraphicsProperties)
                    'Set parent of cloned property
                    cp.SetParent(n)
                    'Add to list
                    n.m_Properties.Add(cp)
                Else
                    'Copy reference
                    n.m_Properties.Add(p)
                End If
            Next
        End If

        Return n
    End Function

    ''' <summary>
    ''' Returns the number of items in the list
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CStr(Me.Count) & " Items"
    End Function

    ''' <summary>
    ''' Ensure we remove reference to our parent and dispose of our
    ''' member items
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        ' Items are disposed before the parent link is dropped.
        Clear()
        m_Parent = Nothing
        MyBase.DisposeInternal()
    End Sub

End Class
