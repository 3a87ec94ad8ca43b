' Turns JSON read from a file or URL into a single DataTable. The data source receives change
' callbacks from its base class, fetches the text and rebuilds only when the text differs from the
' last text it built from. In that case it calls JSONTable.Build and announces the change. Build
' converts the JSON to XML, takes the first array found in depth-first order, and merges every
' entry of that array into one shared tree. Each leaf of that tree becomes a column, and each leaf
' keeps one value slot per row.
Imports DataSourceAPI
Imports System.Data
Imports System.Net
Imports System.Text
Imports System.Xml
Imports System.Runtime.Serialization.Json
Imports System.Xml.Serialization
Imports System.IO

<DataSourceAttribute("JSON", True)> _
Public Class XMLDataSource
    Inherits FileChangeDataSource
    ''' <summary>
    ''' The one table handed out for any requested name; it stays Nothing until the first successful
    ''' load.
    ''' </summary>
    Dim m_Table As DataTable = Nothing
    ''' <summary>
    ''' Text of the last successful build, compared in LoadJSON to skip content that has not
    ''' changed.
    ''' </summary>
    Dim m_LastJSON As String = ""
    Dim m_W As WebClient

    ''' <summary>
    ''' szName is ignored because this source exposes only the table listed by GetTableNames.
    ''' </summary>
    Public Overrides Function GetTable(ByVal szName As String) As System.Data.DataTable
        Return m_Table
    End Function

    Public Overrides Function GetTableNames() As String()
        Dim a(0) As String
        a(0) = "JSON"
        Return a
    End Function

    Public Sub New()
        MyBase.New(1000)
        m_W = New WebClient()
        ' Makes DownloadString decode the response text as UTF-8.
        m_W.Encoding = Encoding.UTF8
    End Sub

    Protected Overrides Sub OnFileChanged(ByVal szPath As String)
        Dim json = File.ReadAllText(szPath)
        LoadJSON(json)
    End Sub

    Protected Overrides Sub OnURLChanged(ByVal u As System.Uri)
        Dim json = m_W.DownloadString(u)
        LoadJSON(json)
    End Sub

    Private Sub LoadJSON(ByVal json As String)
        ' m_LastJSON is updated only after Build and the change notification finish, so if Build
        ' throws, the same content is tried again on the next change.
        If json <> m_LastJSON Then
            m_Table = JSONTable.Build(json)
            OnTableChanged("JSON")
            m_LastJSON = json
        End If
    End Sub

    Protected Overrides Sub SetFileChanged()
        MyBase.SetFileChanged()
        ' Forgets the remembered text, so the next load is rebuilt and announced even if its
        ' content matches the previous load.
        m_LastJSON = ""
    End Sub


End Class

Class JSONTable

    ''' <summary>
    ''' JsonReaderWriterFactory maps the JSON onto XML elements that carry a "type" attribute, and
    ''' array entries appear as "item" elements.
    ''' </summary>
    Private Shared Function ConvertToXML(ByVal jsonData As String) As XmlDocument
        Dim bytes() As Byte
        bytes = Encoding.UTF8.GetBytes(jsonData)

        Dim q As New XmlDictionaryReaderQuotas
        Dim reader As XmlDictionaryReader
        reader = JsonReaderWriterFactory.CreateJsonReader(bytes, q)

        Dim xd As New XmlDocument()
        xd.Load(reader)
        Return xd
    End Function

    Const ARRAY_TYPE As String = "array"
    Const ROOT_TYPE As String = "root"

    Private Class TreeNode
        Public Name As String
        Public Type As String
        Public Parent As TreeNode
        Public Index As Integer = 0 ' Order in children of parent
        ''' <summary>
        ''' Nothing for leaves; GetColumns relies on this to tell leaves from containers.
        ''' </summary>
        Public SubNodes As List(Of TreeNode)
        ''' <summary>
        ''' One entry per row index, with Nothing for rows that lack this leaf.
        ''' </summary>
        Public Values As List(Of XmlNode)

        ''' <summary>
        ''' "item" names are hidden so array entries take their parent's name in column paths.
        ''' </summary>
        Public Function GetDisplayName() As String
            Dim s As String = Name
            Select Case s
                Case "item", "rows"
                    Return ""
                Case Else
                    Return Name
            End Select
        End Function

        ''' <summary>
        ''' For example, the second entry (Index 1) of an array member "tags" gives the parent path
        ''' "tags" plus an empty display name, then the suffix 2, which makes "tags2". The first
        ''' entry stays "tags", and "b" inside object "a" becomes "a_b".
        ''' </summary>
        Public Function GetPath() As String

            Dim s As String = GetDisplayName()

            If Parent IsNot Nothing Then
                Dim p = Parent.GetPath()
                If Not String.IsNullOrEmpty(p) Then
                    If String.IsNullOrEmpty(s) Then
                        s = p
                    Else
                        s = p & "_" & s
                    End If
                End If
            End If

            If Index > 0 Then
                s = s & (Index + 1)
            End If

            Return s
        End Function

        Public Function GetNode(ByVal name As String, ByVal index As Integer) As TreeNode
            If SubNodes Is Nothing Then Return Nothing
            For Each n In SubNodes
                If n.Name = name And n.Index = index Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Depth-first, in the order the nodes were created. A container that never got children,
        ''' such as an empty object, is itself returned as a column and yields empty cells.
        ''' </summary>
        Public Function GetColumns() As TreeNode()
            Dim l As New List(Of TreeNode)
            If SubNodes IsNot Nothing Then
                For Each t In SubNodes
                    l.AddRange(t.GetColumns)
                Next
            Else
                l.Add(Me)
            End If
            Return l.ToArray()
        End Function

        Public Function IsValueType() As Boolean
            ' A node with no type attribute counts as a container, so BuildTree recurses into it.
            If Type Is Nothing Then Return False
            Select Case Type
                Case "number", "string", "boolean", "null"
                    Return True
            End Select
            Return False
        End Function

        Public Function IsArrayType() As Boolean
            If Type = ARRAY_TYPE Then
                Return True
            Else
                Return False
            End If
        End Function

    End Class

    Private Shared Function GetNodeType(ByVal n As XmlNode) As String
        If n.Attributes IsNot Nothing Then
            Dim n1 = n.Attributes.GetNamedItem("type")
            If n1 IsNot Nothing Then Return n1.InnerText
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Pre-order search: the node itself is tested before its children, and the first match wins.
    ''' </summary>
    Private Shared Function FindArrayNode(ByVal n As XmlNode) As XmlNode
        Dim s As String = GetNodeType(n)
        If s IsNot Nothing AndAlso s = ARRAY_TYPE Then Return n

        For Each c As XmlNode In n.ChildNodes
            Dim a = FindArrayNode(c)
            If a IsNot Nothing Then
                Return a
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' A null input, or JSON that contains no array, yields a table with no columns and no rows.
    ''' </summary>
    Public Shared Function Build(ByVal data As String) As System.Data.DataTable
        Dim dt As New DataTable
        If data IsNot Nothing Then
            ' A bare member list such as "a":[1,2] is wrapped in braces so that it parses as an
            ' object.
            If data.StartsWith("""") Then data = "{" & data & "}"
            Dim doc = ConvertToXML(data)
            Dim arrayNode = FindArrayNode(doc.DocumentElement)
            If arrayNode IsNot Nothing Then
                Dim root As New TreeNode
                root.Name = ""
                root.Type = ROOT_TYPE
                root.Parent = Nothing
                Dim rowCount As Integer = 0
                ' Each child of the array is one row, and rowCount serves as that row's index in
                ' the leaves' Values lists.
                For Each rowNode As XmlNode In arrayNode.ChildNodes
                    BuildTree(rowNode, root, rowCount)
                    rowCount += 1
                Next

                Dim columns = root.GetColumns
                For Each c As TreeNode In columns
                    dt.Columns.Add(c.GetPath)
                Next

                For r = 0 To rowCount - 1
                    Dim row = dt.NewRow
                    For c = 0 To columns.Length - 1
                        Dim tc = columns(c)
                        ' Values can be shorter than r when later rows lack this leaf, and those
                        ' cells are left empty.
                        If tc.Values IsNot Nothing AndAlso tc.Values.Count > r Then
                            Dim v = tc.Values(r)
                            If v IsNot Nothing Then
                                row(c) = v.InnerText
                            End If
                        End If
                    Next
                    dt.Rows.Add(row)
                Next

            End If
        End If
        Return dt
    End Function

    ''' <summary>
    ''' Merges rowNode's children into tree t. Object members all keep index 0 and are matched by
    ''' name across rows. Array entries are numbered by position, so each position becomes its own
    ''' column.
    ''' </summary>
    Private Shared Sub BuildTree(ByVal rowNode As XmlNode, ByVal t As TreeNode, ByVal rowNum As Integer)

        Dim index = 0

        Dim parentIsArrayType = t.IsArrayType
        For Each n As XmlNode In rowNode.ChildNodes
            Dim name = n.Name
            Dim s = t.GetNode(name, index)
            If s Is Nothing Then
                s = New TreeNode
                s.Name = name
                s.Parent = t
                s.Index = index
                s.Type = GetNodeType(n)
                If t.SubNodes Is Nothing Then t.SubNodes = New List(Of TreeNode)()
                t.SubNodes.Add(s)
            End If

            If Not s.IsValueType Then
                BuildTree(n, s, rowNum)
            Else
                If s.Values Is Nothing Then
                    s.Values = New List(Of XmlNode)
                End If
                ' Pads with Nothing so that Values(rowNum) lines up with the row. For example, a
                ' leaf first seen in row 2 stores Nothing, Nothing and then its node.
                While rowNum > s.Values.Count
                    s.Values.Add(Nothing)
                End While
                s.Values.Add(n)
            End If

            If parentIsArrayType Then
                index = index + 1
            End If

        Next

    End Sub

End Class
