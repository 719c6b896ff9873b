Imports Op = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum

Namespace Search

    Public Class AbstractSearchXmlTests

        <Fact>
        Public Sub Search_RoundTripsThroughXml()
            ' The Or root holds one child of each node type. "<x&y>" checks that markup characters
            ' in a value come back intact after escaping. The Nothing value on the IsAssigned node
            ' checks that a missing value comes back as Nothing, not as empty text.
            Dim s As New AbstractSearch
            s.SetAsOrSearch()
            s.RootNode.AddAndNode().AddEvvaLinObjectComparisonNode("Computer.OS.Version", Op.GreaterThanEqual, "10.0.2")
            s.RootNode.AddComparisonNode("Computer.Name", "Computer.General.Name", EvvaLinComparer.Comparers.NotContains, "<x&y>", "")
            s.RootNode.AddAnyMeetsNodeNode("Client.Passwords").AddEvvaLinObjectComparisonNode("Computer.Client.Passwords.Title", Op.IsAssigned, Nothing)
            s.RootNode.ChildrenNodes.Add(New AbstractSearch.AbstractSearchNode With {.NodeType = AbstractSearch.SearchType.NotNode})
            Dim xml = s.ConvertToXml()

            Dim back As New AbstractSearch
            Assert.True(back.RevertFromXml(xml))
            ' Writing the reloaded search out again and getting the same text shows that nothing
            ' written is lost in the round trip, not only the fields asserted below.
            Assert.Equal(xml, back.ConvertToXml())
            Dim root = back.RootNode
            Assert.Equal(AbstractSearch.SearchType.OrNode, root.NodeType)
            Assert.Equal(New AbstractSearch.SearchType() {AbstractSearch.SearchType.AndNode, AbstractSearch.SearchType.ComparisonNode, AbstractSearch.SearchType.AnyMeetsNode, AbstractSearch.SearchType.NotNode},
                         root.ChildrenNodes.Select(Function(n) n.NodeType).ToArray())
            Dim version = root.ChildrenNodes(0).ChildrenNodes(0)
            Assert.Equal(Op.GreaterThanEqual, version.EvvaLinModeOperator.Value)
            ' A node added with a model operator has no EvvaLinComparer operator, so only one of
            ' the two operator fields is set on it.
            Assert.Null(version.ComparisonOperator)
            Assert.Equal("10.0.2", version.DataKey)
            Dim name = root.ChildrenNodes(1)
            Assert.Equal(EvvaLinComparer.Comparers.NotContains, name.ComparisonOperator.Value)
            Assert.Equal({"Computer.Name", "Computer.General.Name", "<x&y>", ""}, {name.EvvaLinObjectName, name.EvvaLinObjectKey, name.DataValue, name.DataKey})
            Dim title = root.ChildrenNodes(2).ChildrenNodes.Single()
            ' The AnyMeets node keeps its collection name as its key, and its single child is the
            ' Title comparison.
            Assert.Equal("Client.Passwords", root.ChildrenNodes(2).EvvaLinObjectKey)
            Assert.Null(title.DataValue)

            ' RevertFromXml returns False instead of throwing. It does so for a wrong root
            ' element, and also for the right root with no node inside it.
            Assert.False(back.RevertFromXml("<Other><asn/></Other>"))
            Assert.False(back.RevertFromXml("<EvvaLinAbstractSearch/>"))
        End Sub

        <Fact>
        Public Sub Nodes_GiveTheirTexts()
            Dim s As New AbstractSearch
            s.SetAsAndSearch()
            Dim anyOf = s.RootNode.AddOrNode()
            Dim name = anyOf.AddEvvaLinObjectComparisonNode("Computer.General.Name", Op.TextLike, "web%")
            Dim server = anyOf.AddEvvaLinObjectComparisonNode("Computer.OS.IsServer", Op.IsTrue, "NULL")
            Dim drives = s.RootNode.AddAnyMeetsNodeNode("Drives")
            Dim probe = s.RootNode.AddComparisonNode("Computer.IsProbe", EvvaLinComparer.Comparers.Equals, "true")
            Dim negated As New AbstractSearch.AbstractSearchNode With {.NodeType = AbstractSearch.SearchType.NotNode}
            ' Groups print fixed captions. Comparisons print key, operator text and value. The
            ' IsTrue node prints no value even though its value is "NULL", while the
            ' EvvaLinComparer node prints "compared to" and its value.
            Assert.Equal({"All Of The Following (AND):", "Any Of The Following (OR):", "Computer.General.Name Text is like web%", "Computer.OS.IsServer Is true",
                          "Collection of Drives has item that Meets:", "Computer.IsProbe compared to true", "Not the following:"},
                         {s.RootNode, anyOf, name, server, drives, probe, negated}.Select(Function(n) n.ToString()))
        End Sub

    End Class

End Namespace
