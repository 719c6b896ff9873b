' Helpers that append child elements to an existing XmlNode, creating each element through the
' node's owning document.
Imports System
Imports System.Xml

Public Class XmlHelper
    Public Shared Function AddChildElement(argXmlNode As XmlNode, argNodeName As String) As XmlElement
        ' argXmlNode must sit inside a document; an XmlDocument itself has no OwnerDocument, so it
        ' cannot be passed here.
        Dim xmlElement = argXmlNode.OwnerDocument.CreateElement(argNodeName)
        argXmlNode.AppendChild(xmlElement)
        Return xmlElement
    End Function

    Public Shared Function ConditionalAddNameProperty(argXmlNode As XmlNode, argNodeName As String, argNodeValue As Object) As XmlElement
        ' A value of 42 appends an argNodeName element whose text is "42"; Nothing appends no
        ' element and returns Nothing.
        If argNodeValue Is Nothing = False Then
            Dim xmlElement = argXmlNode.OwnerDocument.CreateElement(argNodeName)
            xmlElement.InnerText = argNodeValue.ToString()

            argXmlNode.AppendChild(xmlElement)
            Return xmlElement
        Else
            Return Nothing
        End If
    End Function
End Class
