Imports VelbeNor.Tests.Data
Imports Op = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum

Namespace Search

    Public Class ContactSearchTests

        Private ReadOnly _marker As String = Guid.NewGuid().ToString("N")
        Private ReadOnly _clientEdf As String = Guid.NewGuid().ToString()
        Private ReadOnly _contactEdf As String = Guid.NewGuid().ToString()
        Private ReadOnly _a, _b, _c As Integer

        ' Contacts A (client 1, managed, Cell "n/a", own EDF "vip"), B (client 1, not managed,
        ' deactivated, no cell) and C (client 2, managed, Cell 555). Client 1 has EDF "gold" and a
        ' password expired in 2020; client 2's expires in 2030. The contact EDF defaults to "std".
        Public Sub New()
            Dim c1 = Insert("Clients", "Name", _marker & "1")
            Dim c2 = Insert("Clients", "Name", _marker & "2")
            Dim clientField = Insert("ExtraField", "LTGuid", _clientEdf, "Name", "Tier", "FType", 0, "Form", 3)
            Dim contactField = Insert("ExtraField", "LTGuid", _contactEdf, "Name", "Level", "FType", 0, "Form", 13)
            Insert("ExtraFieldData", "ID", c1, "ExtraFieldId", clientField, "Value", "gold")
            Insert("ExtraFieldData", "ID", 0, "ExtraFieldId", contactField, "Value", "std")
            Insert("Passwords", "ClientId", c1, "Title", "vpn", "ExpireDate", "2020-06-01")
            Insert("Passwords", "ClientId", c2, "Title", "vpn", "ExpireDate", "2030-01-01")
            _a = Insert("contacts", "ClientID", c1, "LastName", _marker, "ContactFlags", 1, "Cell", "n/a")
            _b = Insert("contacts", "ClientID", c1, "LastName", _marker, "ContactFlags", 2)
            _c = Insert("contacts", "ClientID", c2, "LastName", _marker, "ContactFlags", 1, "Cell", "555")
            Insert("ExtraFieldData", "ID", _a, "ExtraFieldId", contactField, "Value", "vip")
        End Sub

        Private Function NewContactSearch() As AbstractSearch
            Return NewSearch("Contact.General.LastName", _marker)
        End Function

        <Fact>
        Public Sub Contact_SearchReturnsTheRowsItDescribes()
            Dim s = NewContactSearch()
            Dim anyPassword = s.RootNode.AddAnyMeetsNodeNode("Client.Passwords")
            anyPassword.AddEvvaLinObjectComparisonNode("Contact.Client.Passwords.ExpirationDate", Op.LessThan, "2021-01-01")
            Assert.Equal({_a, _b}, Run(Enums.AbstractSearchTargets.Contact, s))

            s = NewContactSearch()
            Dim either = s.RootNode.AddOrNode()
            either.AddEvvaLinObjectComparisonNode("Contact.Edf." & _contactEdf, Op.Equals, "vip")
            either.AddEvvaLinObjectComparisonNode("Contact.General.IsActivated", Op.IsFalse, "")
            Assert.Equal({_a, _b}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' A contact without its own value takes the field's default (row id 0).
            s = NewContactSearch()
            Dim notVip As New AbstractSearch.AbstractSearchNode With {.NodeType = AbstractSearch.SearchType.NotNode}
            s.RootNode.ChildrenNodes.Add(notVip)
            notVip.AddEvvaLinObjectComparisonNode("Contact.Edf." & _contactEdf, Op.NotEqual, "std")
            Assert.Equal({_b, _c}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' The information holder gives the parts a caller joins into its own SELECT.
            Dim sih = TestDatabase.NewContext().ConvertAbstractSearchToSqlInformationHolder(Enums.AbstractSearchTargets.Contact, s, False)
            Dim rows = TestDatabase.Sql.RetrieveDataSet($"SELECT Contacts.ContactId {sih.SQLBody} WHERE {sih.WhereStatement}").Tables(0).Rows
            Assert.Equal({_b, _c}, rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).OrderBy(Function(i) i))
        End Sub

        <Fact>
        Public Sub Contact_MendedNodesGiveTheRightRows()
            ' "Is true" on a Boolean field.
            Dim s = NewContactSearch()
            s.RootNode.AddEvvaLinObjectComparisonNode("Contact.General.IsManaged", Op.IsTrue, "")
            Assert.Equal({_a, _c}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' Assigned: any non-empty text, not only text that reads as a non-zero number.
            s = NewContactSearch()
            s.RootNode.AddEvvaLinObjectComparisonNode("Contact.General.Cell", Op.IsAssigned, "")
            Assert.Equal({_a, _c}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' An empty group, and a comparison node with an EvvaLinComparer operator.
            s = NewContactSearch()
            s.RootNode.AddOrNode()
            s.RootNode.AddComparisonNode("Contact.General.Cell", EvvaLinComparer.Comparers.Contains, "5")
            Assert.Equal({_c}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' "Any meets" with a child that needs a join of its own (the client's EDF).
            s = NewContactSearch()
            Dim anyPassword = s.RootNode.AddAnyMeetsNodeNode("Client.Passwords")
            anyPassword.AddEvvaLinObjectComparisonNode("Contact.Client.Passwords.Title", Op.Equals, "vpn")
            anyPassword.AddEvvaLinObjectComparisonNode("Contact.Client.Edf." & _clientEdf, Op.Equals, "gold")
            Assert.Equal({_a, _b}, Run(Enums.AbstractSearchTargets.Contact, s))

            ' An operator the field's type has no SQL for.
            s = NewContactSearch()
            s.RootNode.AddEvvaLinObjectComparisonNode("Contact.General.Cell", Op.HasRole, "x")
            Assert.Throws(Of Exception)(Function() TestDatabase.NewContext().ConvertAbstractSearchToSql(Enums.AbstractSearchTargets.Contact, s))
        End Sub

    End Class

End Namespace
