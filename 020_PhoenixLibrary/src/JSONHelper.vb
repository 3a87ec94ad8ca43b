' Converts between JSON text and the XML form of the .NET JSON-to-XML mapping, where the top
' element is named root and each element's type attribute records the JSON kind. ConvertToXML and
' ConvertToJSON are inverses over UTF-8 bytes, so a caller can parse JSON, edit the XmlDocument
' (adding nodes made by CreateJSONElement) and write it back. EscapeString stands apart and
' prepares raw text for a hand-built JSON string literal.
Imports System.IO
Imports System.Text
Imports System.Runtime.Serialization.Json
Imports System.Xml

Public Class JSONHelper

    Public Shared Function ConvertToXML(ByVal jsonData As String) As XmlDocument
        Dim bytes() As Byte = Encoding.UTF8.GetBytes(jsonData)
        Dim jr As XmlDictionaryReader
        Dim quotas As XmlDictionaryReaderQuotas = New XmlDictionaryReaderQuotas()
        jr = JsonReaderWriterFactory.CreateJsonReader(bytes, quotas)
        Dim xml As XmlDocument = New XmlDocument()
        ' The document takes its shape from the reader, so its elements and type attributes follow
        ' the mapping and can go back through ConvertToJSON unchanged.
        xml.Load(jr)
        Return xml
    End Function

    Public Shared Function ConvertToJSON(ByVal x As XmlDocument) As String
        Using ms As System.IO.MemoryStream = New MemoryStream()
            Dim jw As XmlDictionaryWriter
            jw = JsonReaderWriterFactory.CreateJsonWriter(ms, Encoding.UTF8)
            ' The JSON writer works from the mapping, so the document passed in must follow it,
            ' with a root element named root.
            x.Save(jw)
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    Public Shared Function ConvertToJSON(ByVal innerXML As String) As String
        Dim x As XmlDocument = New XmlDocument()
        ' innerXML supplies the members as well-formed child elements; for example "<a
        ' type=""string"">x</a>" becomes {"a":"x"}.
        x.LoadXml("<root type=""object"">" + innerXML + "</root>")
        Return ConvertToJSON(x)
    End Function

    Public Shared Function CreateJSONElement(ByVal x As XmlDocument, ByVal name As String, ByVal type As String) As XmlNode
        Dim e As XmlNode = x.CreateElement(name)
        ' The JSON writer reads this attribute to decide how the element is written, e.g.
        ' "string", "number", "object" or "array".
        Dim a As XmlAttribute = x.CreateAttribute("type")
        a.InnerText = type
        e.Attributes.Append(a)
        Return e
    End Function

    ''' <summary>
    ''' Escapes only line feed, carriage return, tab, double quote and backslash, copying every
    ''' other character unchanged; for example a"b becomes a\"b. No surrounding quotes are added.
    ''' </summary>
    Public Shared Function EscapeString(ByVal value As String) As String
        Dim sb As StringBuilder = New StringBuilder()
        Dim c As Char
        For Each c In value
            Select Case c
                Case ControlChars.Lf
                    sb.Append("\n")
                Case ControlChars.Cr
                    sb.Append("\r")
                Case ControlChars.Tab
                    sb.Append("\t")
                Case """"c
                    sb.Append("\""")
                Case "\"c
                    sb.Append("\\")
                Case Else
                    sb.Append(c)
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
