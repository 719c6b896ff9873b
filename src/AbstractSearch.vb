' Builds a tree of search nodes (AND, OR, NOT, comparison, any-meets) that describes a query,
' renders each node as readable text, and round-trips the whole tree through a compact XML string.
' A caller starts with SetAsAndSearch or SetAsOrSearch, which replace RootNode, then grows the
' tree with the Add methods on any node; each of these appends a new child and returns it so it
' can be nested further. ConvertToXml walks the tree recursively and writes one "asn" element per
' node. RevertFromXml parses that same shape back and replaces RootNode.
Imports System.Collections.Generic
Imports System.Xml

Public Class AbstractSearch

    Public Enum SearchType
        AndNode
        OrNode
        ComparisonNode
        AnyMeetsNode
        NotNode
    End Enum

    ''' <summary>
    ''' One node of the search tree. Which fields matter depends on NodeType: group nodes use only
    ''' ChildrenNodes, while comparison and any-meets nodes carry object and data fields.
    ''' </summary>
    Public Class AbstractSearchNode

        Public Property NodeType As SearchType


        Public Property EvvaLinObjectName As String = Nothing

        ''' <summary>
        ''' The comparison helpers copy the object name into the key unless a separate key is
        ''' passed.
        ''' </summary>
        Public Property EvvaLinObjectKey As String = Nothing

        ''' <summary>
        ''' A comparison node normally has either this or EvvaLinModeOperator set. ToString uses the
        ''' model operator text only when this one is empty.
        ''' </summary>
        Public Property ComparisonOperator As Nullable(Of EvvaLinComparer.Comparers) = Nothing

        Public Property DataValue As String = Nothing

        ''' <summary>
        ''' The single-value helpers copy the data value into this key as well.
        ''' </summary>
        Public Property DataKey As String = Nothing

        Public Property EvvaLinModeOperator As Nullable(Of EvvaLinObjectModelInformation.DataTypeComparersEnum) = Nothing


        ''' <summary>
        ''' Created with the node, so it is empty rather than Nothing; AddNodesToXml reads its Count
        ''' without a null check.
        ''' </summary>
        Public Property ChildrenNodes As New List(Of AbstractSearchNode)


        Public Function AddAndNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.AndNode
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function


        Public Function AddOrNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.OrNode
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function


        ''' <summary>
        ''' Sets no object name, so ToString renders the collection name as empty text.
        ''' </summary>
        Public Function AddMeetsNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.AnyMeetsNode
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function


        ''' <summary>
        ''' An omitted or empty key falls back to the name: AddAnyMeetsNodeNode("Doors") gives name
        ''' and key "Doors".
        ''' </summary>
        Public Function AddAnyMeetsNodeNode(ByVal evvalinObjectName As String, Optional ByVal evvalinObjectKey As String = "") As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.AnyMeetsNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = If(String.IsNullOrEmpty(evvalinObjectKey), evvalinObjectName, evvalinObjectKey)
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function


        ''' <summary>
        ''' Key mirrors the name and DataKey mirrors the value; use the five-argument overload when
        ''' they differ.
        ''' </summary>
        Public Function AddComparisonNode(ByVal evvalinObjectName As String, ByVal comparer As EvvaLinComparer.Comparers, ByVal dataValue As String) As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.ComparisonNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = evvalinObjectName
            newNode.ComparisonOperator = comparer
            newNode.DataKey = dataValue
            newNode.DataValue = dataValue
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        Public Function AddComparisonNode(ByVal evvalinObjectName As String, ByVal evvalinObjectKey As String, ByVal comparer As EvvaLinComparer.Comparers, ByVal dataValue As String, ByVal dataKey As String) As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.ComparisonNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = evvalinObjectKey
            newNode.ComparisonOperator = comparer
            newNode.DataKey = dataKey
            newNode.DataValue = dataValue
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' Sets EvvaLinModeOperator and leaves ComparisonOperator empty. ToString relies on that
        ''' to choose the model operator text.
        ''' </summary>
        Public Function AddEvvaLinObjectComparisonNode(ByVal evvalinObjectName As String, ByVal modelOperator As EvvaLinObjectModelInformation.DataTypeComparersEnum, ByVal dataValue As String) As AbstractSearchNode
            Dim newNode As New AbstractSearchNode
            newNode.NodeType = SearchType.ComparisonNode
            newNode.EvvaLinObjectName = evvalinObjectName
            newNode.EvvaLinObjectKey = evvalinObjectName
            newNode.EvvaLinModeOperator = modelOperator
            newNode.DataKey = dataValue
            newNode.DataValue = dataValue
            ChildrenNodes.Add(newNode)

            Return newNode
        End Function


        ''' <summary>
        ''' Only ComparisonNode reaches Case Else, since every other SearchType has its own case.
        ''' </summary>
        Public Overrides Function ToString() As String
            Select Case NodeType
                Case SearchType.AndNode
                    Return "All Of The Following (AND):"
                Case SearchType.AnyMeetsNode
                    Return String.Format("Collection of {0} has item that Meets:", EvvaLinObjectName)
                Case SearchType.OrNode
                    Return "Any Of The Following (OR):"
                Case SearchType.NotNode
                    Return "Not the following:"
                Case Else
                    ' Did we act on an LT App Object or LT Part of an LT App Object
                    If Not ComparisonOperator.HasValue Then
                        ' With the model operator set: a unary operator gives "name op", any other
                        ' gives "name op value".
                        If EvvaLinModeOperator.HasValue Then
                            'check if we should not have a value here
                            If EvvaLinObjectModelInformation.IsComparerUnary(EvvaLinModeOperator.Value) Then
                                Return String.Format("{0} {1}", EvvaLinObjectName, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinModeOperator.Value))
                            End If
                            Return String.Format("{0} {1} {2}", EvvaLinObjectName, EvvaLinObjectModelInformation.GetDataTypeComparersText(EvvaLinModeOperator.Value), DataValue)
                        End If
                    End If
                    ' Reached whenever ComparisonOperator is set, or when neither operator is set;
                    ' the operator itself is not printed.
                    Return String.Format("{0} compared to {1}", EvvaLinObjectName, DataValue)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' Nothing until SetAsAndSearch, SetAsOrSearch or RevertFromXml runs. ConvertToXml then writes
    ''' only the empty outer element, because AddNodesToXml skips a null node.
    ''' </summary>
    Public Property RootNode As AbstractSearchNode


    ''' <summary>
    ''' Replaces any existing tree with an empty AND root.
    ''' </summary>
    Public Sub SetAsAndSearch()
        RootNode = New AbstractSearchNode()
        RootNode.NodeType = SearchType.AndNode
    End Sub


    Public Sub SetAsOrSearch()
        RootNode = New AbstractSearchNode()
        RootNode.NodeType = SearchType.OrNode
    End Sub


    ''' <summary>
    ''' Writes fields in the order st, lon, lok, co, lmo, dv, dk, cn. Null fields and empty nullable
    ''' operators are omitted, so they read back as Nothing. An empty string is still written and
    ''' comes back as "".
    ''' </summary>
    Private Sub AddNodesToXml(ByVal xmlDocument As XmlDocument, ByVal parentNode As XmlElement, ByVal asn As AbstractSearchNode)
        Dim localXmlElement As XmlElement
        Dim nodeElement As XmlElement
        Dim childElement As XmlElement

        If asn IsNot Nothing Then
            nodeElement = xmlDocument.CreateElement("asn")

            childElement = xmlDocument.CreateElement("st") 'short for searchtype
            childElement.InnerText = asn.NodeType.ToString
            nodeElement.AppendChild(childElement)

            If asn.EvvaLinObjectName IsNot Nothing Then
                childElement = xmlDocument.CreateElement("lon") 'short for EvvaLin object name
                childElement.InnerText = asn.EvvaLinObjectName
                nodeElement.AppendChild(childElement)
            End If

            If asn.EvvaLinObjectKey IsNot Nothing Then
                childElement = xmlDocument.CreateElement("lok") 'short for EvvaLin object key
                childElement.InnerText = asn.EvvaLinObjectKey
                nodeElement.AppendChild(childElement)
            End If

            If asn.ComparisonOperator.HasValue Then
                childElement = xmlDocument.CreateElement("co") 'short for comparison operation
                ' Nullable ToString yields the enum member name, which Enum.Parse in
                ' RevertNodeToAbtractNode turns back into the value.
                childElement.InnerText = asn.ComparisonOperator.ToString
                nodeElement.AppendChild(childElement)
            End If

            If asn.EvvaLinModeOperator.HasValue Then
                childElement = xmlDocument.CreateElement("lmo") 'short for evvalin mode operator
                childElement.InnerText = asn.EvvaLinModeOperator.ToString
                nodeElement.AppendChild(childElement)
            End If

            If asn.DataValue IsNot Nothing Then
                childElement = xmlDocument.CreateElement("dv") 'short for data value
                childElement.InnerText = asn.DataValue
                nodeElement.AppendChild(childElement)
            End If

            If asn.DataKey IsNot Nothing Then
                childElement = xmlDocument.CreateElement("dk") 'short for data key
                childElement.InnerText = asn.DataKey
                nodeElement.AppendChild(childElement)
            End If

            ' Children are written inside one "cn" wrapper in list order, so reading them back
            ' keeps their order.
            If asn.ChildrenNodes.Count > 0 Then
                localXmlElement = xmlDocument.CreateElement("cn")
                nodeElement.AppendChild(localXmlElement)
                For Each childASN As AbstractSearchNode In asn.ChildrenNodes
                    AddNodesToXml(xmlDocument, localXmlElement, childASN)
                Next
            End If

            parentNode.AppendChild(nodeElement)
        End If


    End Sub

    ''' <summary>
    ''' The outer element is "EvvaLinAbstractSearch", holding at most one "asn" element for
    ''' RootNode.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xmlDoc As New XmlDocument()
        Dim root As XmlElement = xmlDoc.CreateElement("EvvaLinAbstractSearch")
        xmlDoc.AppendChild(root)
        AddNodesToXml(xmlDoc, root, RootNode)

        Return xmlDoc.OuterXml
    End Function

    ''' <summary>
    ''' Matches child elements by name, so their order does not matter and unknown names are
    ''' ignored. A missing "st" leaves NodeType at its default, AndNode. Enum.Parse throws on a name
    ''' that is not a member.
    ''' </summary>
    Private Function RevertNodeToAbtractNode(ByVal node As XmlNode) As AbstractSearchNode
        Dim sasn As New AbstractSearchNode
        For Each currentNode As XmlNode In node.ChildNodes
            Select Case currentNode.Name
                Case "st"
                    sasn.NodeType = CType(System.Enum.Parse(GetType(SearchType), currentNode.InnerText), SearchType)
                Case "lon"
                    sasn.EvvaLinObjectName = currentNode.InnerText
                Case "lok"
                    sasn.EvvaLinObjectKey = currentNode.InnerText
                Case "co"
                    sasn.ComparisonOperator = CType(System.Enum.Parse(GetType(EvvaLinComparer.Comparers), currentNode.InnerText), EvvaLinComparer.Comparers)
                Case "lmo"
                    sasn.EvvaLinModeOperator = CType(System.Enum.Parse(GetType(EvvaLinObjectModelInformation.DataTypeComparersEnum), currentNode.InnerText), EvvaLinObjectModelInformation.DataTypeComparersEnum)
                Case "dv"
                    sasn.DataValue = currentNode.InnerText
                Case "dk"
                    sasn.DataKey = currentNode.InnerText
                Case "cn"
                    ' Every child of "cn" is converted recursively as a nested node.
                    For Each cNode As XmlNode In currentNode.ChildNodes
                        sasn.ChildrenNodes.Add(RevertNodeToAbtractNode(cNode))
                    Next
            End Select
        Next

        Return sasn
    End Function

    ''' <summary>
    ''' Returns False when the root element has another name or no children. Malformed XML makes
    ''' LoadXml throw. RootNode changes only when it returns True.
    ''' </summary>
    Public Function RevertFromXml(ByVal xmlString As String) As Boolean
        Dim doc = New XmlDocument()
        ' With no resolver set, external DTDs and entities are not fetched while loading.
        doc.XmlResolver = Nothing
        doc.LoadXml(xmlString)
        Dim element = doc.DocumentElement
        If element.Name <> "EvvaLinAbstractSearch" Then Return False
        If Not element.HasChildNodes Then Return False

        ' Only the first child is read as the root node, and it must be an element or the cast
        ' throws.
        Dim convertNode As XmlElement = CType(element.FirstChild, XmlElement)
        RootNode = RevertNodeToAbtractNode(convertNode)

        Return True
    End Function
End Class
