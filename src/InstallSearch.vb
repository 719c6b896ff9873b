' Builds a tree of search conditions (AND, OR, comparison, any-meets and not nodes) under
' RootNode, turns it into a compact XML form and back, and deep-copies it. Callers first set a
' root with SetAsAndSearch or SetAsOrSearch, then grow the tree with the Add methods, each of
' which appends a new child and returns it so that more children can be nested beneath it.
' ConvertToXml and StoreInXml walk the tree recursively through AddNodesToXml. RevertFromXml and
' RevertFromXmlNode rebuild it through RevertNodeToAbtractNode. Clone copies each node with
' CreateSearchClone and rebuilds the child lists with CloneChildren.
Imports System.Xml
Imports VelbeNor.InstallSearch

Public Class InstallSearch
    Implements ICloneable

    Public Enum SearchType
        AndNode
        OrNode
        ComparisonNode
        AnyMeetsNode
        NotNode
    End Enum

    ''' <summary>
    ''' Which properties a node carries depends on NodeType. Logical nodes are built with only
    ''' ChildrenNodes. Comparison nodes get an object name and key, an operator and data. Any-meets
    ''' nodes get an object name and key plus children.
    ''' </summary>
    Public Class AbstractSearchNode
        Public Property NodeType As SearchType
        Public Property EvvaLinObjectName As String = Nothing
        Public Property EvvaLinObjectKey As String = Nothing
        ''' <summary>
        ''' This is nullable so that non-comparison nodes hold no operator. When it is Nothing,
        ''' AddNodesToXml skips the "co" element and ToString falls back to its plain wording.
        ''' </summary>
        Public Property ComparisonOperator As EvvaLinComparer.Comparers? = Nothing
        Public Property DataValue As String = Nothing
        Public Property DataKey As String = Nothing
        ''' <summary>
        ''' Each instance starts with its own empty list. AddNodesToXml checks Count to decide
        ''' whether to write a "cn" element.
        ''' </summary>
        Public Property ChildrenNodes As New List(Of AbstractSearchNode)


        ''' <summary>
        ''' Returns the new child rather than Me, so chained calls descend the tree. For example,
        ''' root.AddOrNode().AddComparisonNode(...) places the comparison inside the OR node, not
        ''' beside it.
        ''' </summary>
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
        ''' This creates an any-meets node with no object name or key. Those properties stay
        ''' Nothing, so no "lon" or "lok" element is written for it.
        ''' </summary>
        Public Function AddMeetsNode() As AbstractSearchNode
            Dim newNode As New AbstractSearchNode

            newNode.NodeType = SearchType.AnyMeetsNode

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        Public Function AddAnyMeetsNodeNode(evvalinObjectName As String, Optional evvalinObjectKey As String = "") As AbstractSearchNode
            Dim newNode As New AbstractSearchNode

            newNode.NodeType = SearchType.AnyMeetsNode
            newNode.EvvaLinObjectName = evvalinObjectName
            ' An empty or missing key falls back to the object name, so EvvaLinObjectKey is
            ' never left Nothing by this method.
            newNode.EvvaLinObjectKey = If(String.IsNullOrEmpty(evvalinObjectKey), evvalinObjectName, evvalinObjectKey)

            ChildrenNodes.Add(newNode)

            Return newNode
        End Function

        ''' <summary>
        ''' In this overload the key copies the name and DataKey copies DataValue. The serialized
        ''' node therefore carries "lon"/"lok" and "dv"/"dk" pairs with identical text.
        ''' </summary>
        Public Function AddComparisonNode(evvalinObjectName As String, comparer As EvvaLinComparer.Comparers, dataValue As String) As AbstractSearchNode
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

        Public Function AddComparisonNode(evvalinObjectName As String, evvalinObjectKey As String, comparer As EvvaLinComparer.Comparers, dataValue As String, dataKey As String) As AbstractSearchNode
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
        ''' Produces display text. Case Else covers ComparisonNode. A NotNode has no Add method
        ''' here, but one can still arrive through XML.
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
                    If ComparisonOperator IsNot Nothing Then
                        ' The operator label is looked up by the enum's integer value, so the
                        ' dictionary returned here must contain a key for every Comparers value
                        ' that is used, or the indexer throws.
                        Dim dictionary As Dictionary(Of Integer, String) = EvvaLinComparer.GetDictionaryOfOptions(Nothing)
                        Return String.Format("{0} {1} {2}", EvvaLinObjectName, dictionary(CInt(ComparisonOperator.Value)), DataValue)
                    Else
                        Return String.Format("{0} compared to {1}", EvvaLinObjectName, DataValue)
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Copies only the scalar properties. The copy gets a fresh, empty ChildrenNodes list, and
        ''' CloneChildren fills it afterwards.
        ''' </summary>
        Public Function CreateSearchClone() As AbstractSearchNode
            Return New AbstractSearchNode With {
                .NodeType = NodeType,
                .ComparisonOperator = ComparisonOperator,
                .EvvaLinObjectKey = EvvaLinObjectKey,
                .EvvaLinObjectName = EvvaLinObjectName,
                .DataKey = DataKey,
                .DataValue = DataValue
                }
        End Function
    End Class

    Public Property RootNode As AbstractSearchNode

    ''' <summary>
    ''' Replaces any existing tree with a new empty AND root. The previous RootNode and its children
    ''' are dropped.
    ''' </summary>
    Public Sub SetAsAndSearch()
        RootNode = New AbstractSearchNode
        RootNode.NodeType = SearchType.AndNode
    End Sub

    Public Sub SetAsOrSearch()
        RootNode = New AbstractSearchNode
        RootNode.NodeType = SearchType.OrNode
    End Sub

    ''' <summary>
    ''' Each node becomes an "asn" element. Its "st" type name comes first, followed by optional
    ''' elements written only for properties that are not Nothing. Last comes a "cn" wrapper holding
    ''' the children in list order. The element is attached to its parent only after its subtree is
    ''' complete, and a Nothing node writes nothing.
    ''' </summary>
    Private Sub AddNodesToXml(xmlDocument As XmlDocument, parentNode As XmlElement, asn As AbstractSearchNode)
        If asn IsNot Nothing Then
            Dim absNode As XmlElement = xmlDocument.CreateElement("asn")
            Dim aNode As XmlElement = xmlDocument.CreateElement("st")
            aNode.InnerText = asn.NodeType.ToString()
            absNode.AppendChild(aNode)


            If asn.EvvaLinObjectName IsNot Nothing Then
                aNode = xmlDocument.CreateElement("lon")
                aNode.InnerText = asn.EvvaLinObjectName
                absNode.AppendChild(aNode)
            End If

            If asn.EvvaLinObjectKey IsNot Nothing Then
                aNode = xmlDocument.CreateElement("lok")
                aNode.InnerText = asn.EvvaLinObjectKey
                absNode.AppendChild(aNode)
            End If

            If asn.ComparisonOperator IsNot Nothing Then
                aNode = xmlDocument.CreateElement("co")
                ' Calling ToString on the nullable writes the enum member's name.
                ' RevertNodeToAbtractNode reads that name back with Enum.Parse.
                aNode.InnerText = asn.ComparisonOperator.ToString()
                absNode.AppendChild(aNode)
            End If

            If asn.DataValue IsNot Nothing Then
                aNode = xmlDocument.CreateElement("dv")
                aNode.InnerText = asn.DataValue
                absNode.AppendChild(aNode)
            End If

            If asn.DataKey IsNot Nothing Then
                aNode = xmlDocument.CreateElement("dk")
                aNode.InnerText = asn.DataKey
                absNode.AppendChild(aNode)
            End If

            If asn.ChildrenNodes.Count > 0 Then
                Dim cnNode As XmlElement = xmlDocument.CreateElement("cn")
                absNode.AppendChild(cnNode)
                For Each lstNode As AbstractSearchNode In asn.ChildrenNodes
                    AddNodesToXml(xmlDocument, cnNode, lstNode)
                Next
            End If

            parentNode.AppendChild(absNode)
        End If
    End Sub

    ''' <summary>
    ''' Returns a standalone string whose root element EvvaLinAbstractSearch holds a single "asn".
    ''' When RootNode is Nothing, the root element is empty, and RevertFromXml returns False for
    ''' that output.
    ''' </summary>
    Public Function ConvertToXml() As String
        Dim xmlDocument As XmlDocument = New XmlDocument

        Dim xmlElement As XmlElement = xmlDocument.CreateElement("EvvaLinAbstractSearch")
        xmlDocument.AppendChild(xmlElement)
        AddNodesToXml(xmlDocument, xmlElement, RootNode)
        Return xmlDocument.OuterXml
    End Function

    ''' <summary>
    ''' The cast throws if parentNode is not an XmlElement. The elements are created by doc, so doc
    ''' must be the document that owns parentNode, otherwise AppendChild rejects them.
    ''' </summary>
    Public Sub StoreInXml(parentNode As Xml.XmlNode, doc As Xml.XmlDocument)
        Dim parentElement As XmlElement = CType(parentNode, XmlElement)
        AddNodesToXml(doc, parentElement, RootNode)
    End Sub

    ''' <summary>
    ''' Child elements are matched by name in any order, and unknown names are ignored. A missing
    ''' "st" leaves NodeType at its default, the first enum member, AndNode. Unknown type or
    ''' operator text makes Enum.Parse throw.
    ''' </summary>
    Private Function RevertNodeToAbtractNode(node As XmlNode) As AbstractSearchNode
        Dim asn As New AbstractSearchNode
        For Each anode As XmlNode In node.ChildNodes
            Select Case anode.Name
                Case "st"
                    asn.NodeType = CType([Enum].Parse(GetType(SearchType), anode.InnerText), SearchType)
                Case "lon"
                    asn.EvvaLinObjectName = anode.InnerText
                Case "lok"
                    asn.EvvaLinObjectKey = anode.InnerText
                Case "co"
                    asn.ComparisonOperator = CType([Enum].Parse(GetType(EvvaLinComparer.Comparers), anode.InnerText), EvvaLinComparer.Comparers)
                Case "dv"
                    asn.DataValue = anode.InnerText
                Case "dk"
                    asn.DataKey = anode.InnerText
                Case "cn"
                    ' Each child of "cn" is rebuilt recursively, so nesting depth and child order
                    ' match the written XML.
                    For Each cnode As XmlNode In anode.ChildNodes
                        asn.ChildrenNodes.Add(RevertNodeToAbtractNode(cnode))
                    Next
            End Select
        Next
        Return asn
    End Function

    ''' <summary>
    ''' Returns False only for a wrong root name or an empty root. Malformed XML makes LoadXml throw
    ''' instead. Only the first child becomes RootNode, and the cast throws if that child is not an
    ''' element.
    ''' </summary>
    Public Function RevertFromXml(xmlString As String) As Boolean
        Dim xmlDoc As XmlDocument = New XmlDocument()
        xmlDoc.LoadXml(xmlString)
        Dim startNode As XmlElement = xmlDoc.DocumentElement
        If startNode.Name <> "EvvaLinAbstractSearch" Then
            Return False
        End If

        If startNode.HasChildNodes = False Then
            Return False
        End If
        Dim firstNode As XmlElement = CType(startNode.FirstChild, XmlElement)
        Me.RootNode = RevertNodeToAbtractNode(firstNode)
        Return True
    End Function

    ''' <summary>
    ''' Expects the "asn" element itself, not a container. This matches StoreInXml, which appends
    ''' the "asn" directly under the caller's parent.
    ''' </summary>
    Public Sub RevertFromXmlNode(xmlNode As XmlElement)
        Me.RootNode = RevertNodeToAbtractNode(xmlNode)
    End Sub

    ''' <summary>
    ''' Walks depth-first, adding each clone to the destination in source order and then filling the
    ''' clone from its own source node, so the tree shape is reproduced exactly.
    ''' </summary>
    Private Sub CloneChildren(sourceSearchNode As AbstractSearchNode, destSearchNode As AbstractSearchNode)
        For Each absNode As AbstractSearchNode In sourceSearchNode.ChildrenNodes
            Dim cloneNode As AbstractSearchNode = absNode.CreateSearchClone()

            destSearchNode.ChildrenNodes.Add(cloneNode)

            If sourceSearchNode.ChildrenNodes.Count > 0 Then
                CloneChildren(absNode, cloneNode)
            End If
        Next
    End Sub

    ''' <summary>
    ''' RootNode must be set, because it is dereferenced here. The result shares no node objects or
    ''' child lists with the original, so editing one tree leaves the other unchanged.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim returnObject = New InstallSearch
        returnObject.RootNode = RootNode.CreateSearchClone()
        CloneChildren(RootNode, returnObject.RootNode)

        Return returnObject
    End Function
End Class
