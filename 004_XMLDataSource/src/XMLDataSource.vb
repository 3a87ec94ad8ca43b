' Exposes one table named "XML", rebuilt from an XML file or URL whenever the base class reports a
' change. Each load selects nodes with the XPath property and turns each node into a row. The
' node's attributes and child nodes become string columns. The whole document text is cached so
' repeated change events for the same content rebuild nothing until SetFileChanged clears the
' cache.
Imports DataSourceAPI
Imports System.IO
Imports System.Xml
<DataSourceAttribute("XML", True)> _
Public Class XMLDataSource
    Inherits FileChangeDataSource

    Private m_Table As DataTable = Nothing
    Private m_LastXML As String = "" 'used to check for changes of multiple 
    ' file system events in one update

    Public Overrides Function GetTable(ByVal szName As String) As System.Data.DataTable
        ' The requested name is ignored, and the result is Nothing until a load succeeds.
        Return m_Table
    End Function

    Public Overrides Function GetTableNames() As String()
        Dim a(0) As String
        a(0) = "XML"
        Return a
    End Function
    Public Sub New()
        MyBase.New(1000)
    End Sub

    Protected Overrides Sub OnFileChanged(szPath As String)
        Try
            Dim szXPath As String = GetProperty("XPath")
            If Not String.IsNullOrEmpty(szXPath) Then
                Dim xml As New XmlDocument
                ' With no resolver, external resources referenced by the document are not fetched
                ' during Load.
                xml.XmlResolver = Nothing
                xml.Load(szPath)
                ' Load errors here are swallowed, so the previous table stays in place.
                LoadXML(xml, szXPath)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Overrides Sub OnURLChanged(u As System.Uri)
        Try
            Dim szXPath As String = GetProperty("XPath")
            If Not String.IsNullOrEmpty(szXPath) Then
                Dim xml As New XmlDocument
                xml.XmlResolver = Nothing
                xml.Load(u.ToString)
                LoadXML(xml, szXPath)
            End If
        Catch ex As Exception
            ' When the URL load fails, the base class handling runs instead.
            MyBase.OnURLChanged(u)
        End Try
    End Sub
    Private Sub LoadXML(x As XmlDocument, szXPath As String)
        Dim xString As String = x.OuterXml
        If xString <> m_LastXML Then
            Dim table As New DataTable
            For Each node As XmlNode In x.SelectNodes(szXPath)
                Dim row As DataRow = table.NewRow
                For Each att As XmlNode In node.Attributes
                    If Not table.Columns.Contains(att.Name) Then
                        table.Columns.Add(att.Name)
                    End If
                    ' Attributes are written before children, so a child element with the same
                    ' name overwrites the attribute. Text children appear as a "#text" column.
                    row(att.Name) = att.InnerText
                Next
                For Each child As XmlNode In node.ChildNodes
                    If Not table.Columns.Contains(child.Name) Then
                        table.Columns.Add(child.Name)
                    End If
                    ' For example, <item id="1"><name>A</name></item> yields columns id and name
                    ' with the values "1" and "A".
                    row(child.Name) = child.InnerText
                Next
                table.Rows.Add(row)
            Next
            m_Table = table
            OnTableChanged("XML")
            m_LastXML = xString
        End If
    End Sub

    Public Overrides Function GetPropertyNames() As String()
        Dim a(0) As String
        a(0) = "XPath"
        Return a
    End Function

    Public Overrides Function GetProperty(szName As String) As String
        If szName = "XPath" Then
            Return MyBase.GetProperty(szName)
        Else
            Return ""
        End If
    End Function

    Protected Overrides Sub SetFileChanged()
        MyBase.SetFileChanged()
        ' Clearing the cache forces the next load to rebuild even if the XML is unchanged.
        m_LastXML = ""
    End Sub
End Class
