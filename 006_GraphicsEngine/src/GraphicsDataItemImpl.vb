''' <summary>
''' Holds one named string value inside a GraphicsDataImpl, together with its type, its flags and
''' any attached interfaces. Assigning a different Value notifies the owner, which decides whether
''' the change joins the next update batch, while SetInitialValue replaces the value silently.
''' </summary>
Public Class GraphicsDataItemImpl
    Implements IGraphicsDataItem

    Private m_Name As String
    Private m_Type As GraphicsDataType
    Private m_Value As String
    Private m_Owner As GraphicsDataImpl
    Private m_Flags As GraphicsDataFlags

    Public Sub New(owner As GraphicsDataImpl, szName As String, t As GraphicsDataType, initialValue As String)
        m_Owner = owner
        m_Name = szName
        m_Type = t
        m_Value = initialValue
    End Sub
    Public ReadOnly Property Type As GraphicsDataType Implements IGraphicsDataItem.Type
        Get
            Return m_Type
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IGraphicsDataItem.Name
        Get
            ' Computed on every read, so the result follows the owner's current name: owner
            ' "Title" and name "Text" give "Title.Text".
            Dim szOwner As String = m_Owner.Name
            If Not String.IsNullOrEmpty(szOwner) Then
                Return szOwner & "." & m_Name
            End If
            Return m_Name
        End Get
    End Property
    Public Sub SetInitialValue(value As String) Implements IGraphicsDataItem.SetInitialValue
        m_Value = value
    End Sub
    Protected Sub OnItemChanged()
        m_Owner.OnItemChanged(Me)
    End Sub
    Public Property Value As String Implements IGraphicsDataItem.Value
        Set(v As String)
            ' Visual Basic string comparison treats Nothing as equal to an empty string, so
            ' assigning "" over Nothing raises no change.
            If v <> m_Value Then
                m_Value = v
                OnItemChanged()
            End If
        End Set
        Get
            Return m_Value
        End Get
    End Property

    Private m_Interfaces As New List(Of IGraphicsInterface)
    Public Sub SetFlags(f As GraphicsDataFlags)
        m_Flags = f
    End Sub
    Public Sub AddInterface(i As IGraphicsInterface)
        m_Interfaces.Add(i)
    End Sub

    ''' <summary>
    ''' Returns the first attached interface whose runtime type is assignable to t, or Nothing.
    ''' </summary>
    Public Function GetInterface(t As System.Type) As IGraphicsInterface Implements IGraphicsDataItem.GetInterface
        For Each i In m_Interfaces
            If t.IsAssignableFrom(i.GetType) Then Return i
        Next
        Return Nothing
    End Function

    Public ReadOnly Property Flags As GraphicsDataFlags Implements IGraphicsDataItem.Flags
        Get
            Return m_Flags
        End Get
    End Property
End Class
