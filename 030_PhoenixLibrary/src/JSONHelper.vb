' Converts between JSON text and XmlDocument using the JSON-to-XML mapping of
' JsonReaderWriterFactory, in which each JSON value becomes an element whose type attribute names
' its kind. ConvertToXML parses JSON into that form. CreateJSONElement builds typed elements so
' callers can assemble such a document, and ConvertToJSON writes the document back out as JSON.
' EscapeString stands apart and escapes text for JSON built by hand.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports System.Runtime.Serialization.Json

Public Class JSONHelper
    Public Shared Function ConvertToXML(ByVal jsonData As String) As XmlDocument
        Dim jsonBytes = Encoding.UTF8.GetBytes(jsonData)
        Dim reader As XmlDictionaryReader
        Dim quotas As New XmlDictionaryReaderQuotas()
        ' Default quotas apply, so very long strings or deep nesting make the reader throw.
        reader = JsonReaderWriterFactory.CreateJsonReader(jsonBytes, quotas)

        Dim doc As New XmlDocument()
        doc.Load(reader)
        Return doc
    End Function

    Public Shared Function ConvertToJSON(ByVal x As XmlDocument) As String
        Dim json As String
        Using ms As New MemoryStream()
            Dim writer = JsonReaderWriterFactory.CreateJsonWriter(ms, Encoding.UTF8)

            x.Save(writer)
            json = Encoding.UTF8.GetString(ms.ToArray())
        End Using

        Return json
    End Function

    Public Shared Function ConvertToJSON(ByVal innerXML As String) As String
        Dim x As New XmlDocument()
        ' The wrapper supplies the root object the JSON writer expects, so innerXML must be typed
        ' sibling elements; for example, <a type="string">x</a> becomes {"a":"x"}.
        x.LoadXml("<root type=""object"">" + innerXML + "</root>")

        Return ConvertToJSON(x)
    End Function


    Public Shared Function CreateJSONElement(ByVal x As XmlDocument, ByVal name As String, ByVal type As String) As XmlNode
        Dim n As XmlNode, a As XmlAttribute
        n = x.CreateElement(name)
        a = x.CreateAttribute("type")
        a.InnerText = type
        n.Attributes.Append(a)

        Return n
    End Function

    ''' <summary>
    ''' Only newline, carriage return, tab, double quote and backslash are escaped, and every other
    ''' character is copied as is.
    ''' </summary>
    Public Shared Function EscapeString(ByVal value As String) As String
        Dim sb As New StringBuilder()

        For Each c As Char In value
            Select Case c
                Case ControlChars.Lf
                    sb.Append("\n")
                    Exit Select
                Case ControlChars.Cr
                    sb.Append("\r")
                    Exit Select
                Case ControlChars.Tab
                    sb.Append("\t")
                    Exit Select
                Case """"c
                    sb.Append("\""")
                    Exit Select
                Case "\"c
                    sb.Append("\\")
                    Exit Select
                Case Else
                    sb.Append(c)
                    Exit Select
            End Select
        Next
        Return sb.ToString()
    End Function
End Class
