' Translates signaling JSON between the browser WebRTC shape, where fields sit under message, and
' the IceLink shape with sdpMessage/isOffer and sdpCandidateAttribute/sdpMediaIndex. Each function
' parses its input into XML with JSONHelper, reads fields by XPath, builds a new document of typed
' elements and converts that back to JSON. The reverse conversions write type/sdp and
' candidate/sdpMLineIndex at the top level, with no message wrapper and no sdpMid.
Imports System.Xml
Imports PhoenixLibrary

Public Class IceLink3JSONHelper
	Public Shared Function ConvertFromWebRTCOffer(offerJson As String) As String
		Dim doc = JSONHelper.ConvertToXML(offerJson)
		Dim retDoc As XmlDocument = New XmlDocument()

		Dim root = JSONHelper.CreateJSONElement(retDoc, "root", "object")

		Dim sdpMessage = JSONHelper.CreateJSONElement(retDoc, "sdpMessage", "string")
		' root/message/sdp must exist; otherwise SelectSingleNode returns Nothing and reading
		' InnerText throws.
		sdpMessage.InnerText = doc.SelectSingleNode("root/message/sdp").InnerText
		root.AppendChild(sdpMessage)

		Dim typeNode = doc.SelectSingleNode("root/message/type")
		Dim isOffer = JSONHelper.CreateJSONElement(retDoc, "isOffer", "boolean")
		' Any type other than exactly "offer", such as "answer", gives false.
		If typeNode.InnerText = "offer" Then
			isOffer.InnerText = "true"
		Else
			isOffer.InnerText = "false"
		End If
		root.AppendChild(isOffer)

		retDoc.AppendChild(root)

		Return JSONHelper.ConvertToJSON(retDoc)
	End Function
	Public Shared Function ConvertFromWebRTCCandidate(candidateJson As String) As String
		Dim doc = JSONHelper.ConvertToXML(candidateJson)
		Dim retDoc As XmlDocument = New XmlDocument()

		Dim root = JSONHelper.CreateJSONElement(retDoc, "root", "object")

		Dim candidateMessage = JSONHelper.CreateJSONElement(retDoc, "sdpCandidateAttribute", "string")
		' IceLink takes the full SDP attribute line, so "a=" is prefixed here;
		' ConvertToWebRTCCandidate strips it again.
		candidateMessage.InnerText = "a=" & doc.SelectSingleNode("root/message/candidate").InnerText
		root.AppendChild(candidateMessage)

		Dim sdpMidTypeNode = doc.SelectSingleNode("root/message/sdpMid")
		Dim mediaIndex = JSONHelper.CreateJSONElement(retDoc, "sdpMediaIndex", "number")
		mediaIndex.InnerText = doc.SelectSingleNode("root/message/sdpMLineIndex").InnerText
		' A video candidate with line index 0 is moved to 1; e.g. sdpMid "video" with
		' sdpMLineIndex 0 gives sdpMediaIndex 1. sdpMid may be absent, and then the index is kept.
		If sdpMidTypeNode IsNot Nothing AndAlso sdpMidTypeNode.InnerText = "video" AndAlso mediaIndex.InnerText = "0" Then
			mediaIndex.InnerText = "1"
		End If
		root.AppendChild(mediaIndex)

		retDoc.AppendChild(root)

		Return JSONHelper.ConvertToJSON(retDoc)
	End Function
	Public Shared Function ConvertToWebRTCOffer(offerJson As String) As String
		Dim doc = JSONHelper.ConvertToXML(offerJson)
		Dim retDoc As XmlDocument = New XmlDocument()

		Dim root = JSONHelper.CreateJSONElement(retDoc, "root", "object")

		Dim typeMessage = JSONHelper.CreateJSONElement(retDoc, "type", "string")
		' The // paths find isOffer and sdpMessage at any depth of the input.
		Dim typeNode = doc.SelectSingleNode("//isOffer")
		If typeNode.InnerText = "true" Then
			typeMessage.InnerText = "offer"
		Else
			typeMessage.InnerText = "answer"
		End If
		root.AppendChild(typeMessage)

		Dim sdpMessage = JSONHelper.CreateJSONElement(retDoc, "sdp", "string")
		sdpMessage.InnerText = doc.SelectSingleNode("//sdpMessage").InnerText
		root.AppendChild(sdpMessage)

		retDoc.AppendChild(root)

		Return JSONHelper.ConvertToJSON(retDoc)
	End Function
	Public Shared Function ConvertToWebRTCCandidate(candidateJson As String) As String
		Dim doc = JSONHelper.ConvertToXML(candidateJson)
		Dim retDoc As XmlDocument = New XmlDocument()

		Dim root = JSONHelper.CreateJSONElement(retDoc, "root", "object")

		Dim candidateMessage = JSONHelper.CreateJSONElement(retDoc, "candidate", "string")
		' Substring(2) drops the two-character "a=" prefix; e.g. "a=candidate:1 ..." becomes
		' "candidate:1 ...".
		candidateMessage.InnerText = doc.SelectSingleNode("//sdpCandidateAttribute").InnerText.Substring(2)
		root.AppendChild(candidateMessage)

		Dim mediaIndexNode = doc.SelectSingleNode("//sdpMediaIndex")
		Dim lineIndex = JSONHelper.CreateJSONElement(retDoc, "sdpMLineIndex", "number")
		lineIndex.InnerText = mediaIndexNode.InnerText
		root.AppendChild(lineIndex)

		retDoc.AppendChild(root)

		Return JSONHelper.ConvertToJSON(retDoc)
	End Function
End Class
