' Translates signalling messages between the browser WebRTC JSON shape and the shape IceLink uses.
' Each method parses the JSON into XML with PhoenixLibrary.JSONHelper. Browser input is read under
' root/message, while IceLink input is searched at any depth. Each method then builds a fresh root
' object of typed elements and turns it back into JSON. The four methods form two pairs, one for
' offers and one for candidates, each with one direction per method. Every field a method reads
' must be present in its input.
Imports System.Xml
Imports VALMEBEX.IceLink

Public Class IceLink3JSONHelper

#Region "Public Methods"

    Public Shared Function ConvertFromWebRTCOffer(ByVal offerJson As String) As String
        Dim xml As XmlDocument = PhoenixLibrary.JSONHelper.ConvertToXML(offerJson)
        Dim doc As New XmlDocument()
        Dim root As XmlNode = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "root", "object")
        Dim message As XmlNode

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "sdpMessage", "string")
        ' Example: a browser message with type "answer" and sdp "v=0..." becomes sdpMessage
        ' "v=0..." with isOffer false.
        message.InnerText = xml.SelectSingleNode("root/message/sdp").InnerText
        root.AppendChild(message)

        Dim typeElem As XmlNode = xml.SelectSingleNode("root/message/type")
        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "isOffer", "boolean")
        ' The comparison is exact, so any type other than "offer" yields false.
        If typeElem.InnerText = "offer" Then
            message.InnerText = "true"
        Else
            message.InnerText = "false"
        End If
        root.AppendChild(message)

        doc.AppendChild(root)
        Return PhoenixLibrary.JSONHelper.ConvertToJSON(doc)
    End Function

    Public Shared Function ConvertFromWebRTCCandidate(ByVal candidateJson As String) As String
        Dim xml As XmlDocument = PhoenixLibrary.JSONHelper.ConvertToXML(candidateJson)
        Dim doc As New XmlDocument()
        Dim root As XmlNode = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "root", "object")
        Dim message As XmlNode

        Dim sdpMediaType As XmlNode = xml.SelectSingleNode("root/message/sdpMid")

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "sdpCandidateAttribute", "string")
        ' The browser candidate lacks the SDP attribute prefix, so "a=" is prepended;
        ' ConvertToWebRTCCandidate removes it again.
        message.InnerText = "a=" & xml.SelectSingleNode("root/message/candidate").InnerText
        root.AppendChild(message)

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "sdpMediaIndex", "number")
        message.InnerText = xml.SelectSingleNode("root/message/sdpMLineIndex").InnerText

        If Not sdpMediaType Is Nothing AndAlso sdpMediaType.InnerText = "video" AndAlso message.InnerText = "0" Then
            message.InnerText = "1"
        End If
        root.AppendChild(message)

        doc.AppendChild(root)
        Return PhoenixLibrary.JSONHelper.ConvertToJSON(doc)
    End Function

    Public Shared Function ConvertToWebRTCOffer(ByVal offerJson As String) As String
        Dim xml As XmlDocument = PhoenixLibrary.JSONHelper.ConvertToXML(offerJson)
        Dim doc As New XmlDocument()
        Dim root As XmlNode = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "root", "object")
        Dim message As XmlNode

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "type", "string")
        Dim typeElem As XmlNode = xml.SelectSingleNode("//isOffer")
        ' Only the exact text "true" gives offer; anything else becomes answer.
        If typeElem.InnerText = "true" Then
            message.InnerText = "offer"
        Else
            message.InnerText = "answer"
        End If
        root.AppendChild(message)

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "sdp", "string")
        message.InnerText = xml.SelectSingleNode("//sdpMessage").InnerText
        root.AppendChild(message)

        doc.AppendChild(root)
        Return PhoenixLibrary.JSONHelper.ConvertToJSON(doc)
    End Function

    Public Shared Function ConvertToWebRTCCandidate(ByVal candidateJson As String) As String
        Dim xml As XmlDocument = PhoenixLibrary.JSONHelper.ConvertToXML(candidateJson)
        Dim doc As New XmlDocument()
        Dim root As XmlNode = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "root", "object")
        Dim message As XmlNode

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "candidate", "string")
        ' Substring(2) drops the first two characters, the "a=" added on the way in, so the
        ' attribute must be at least two characters long.
        message.InnerText = xml.SelectSingleNode("//sdpCandidateAttribute").InnerText.Substring(2)
        root.AppendChild(message)

        Dim sdpMediaIndex As XmlNode = xml.SelectSingleNode("//sdpMediaIndex")

        message = PhoenixLibrary.JSONHelper.CreateJSONElement(doc, "sdpMLineIndex", "number")
        ' The index is copied unchanged, so the video 0-to-1 remapping done on the way in is not
        ' reversed here.
        message.InnerText = sdpMediaIndex.InnerText
        root.AppendChild(message)

        doc.AppendChild(root)
        Return PhoenixLibrary.JSONHelper.ConvertToJSON(doc)
    End Function

#End Region

End Class
