Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Repository
Imports VelbeNor.EvvaLinXpress.Control
Imports VelbeNor.Tests.Data
Imports Comparer = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum
Imports Ui = VelbeNor.Tests.SearchControlTests.SearchUi

Namespace SearchControlTests

    ''' <summary>The custom operations (a test per group), then the rules the control's jobs rest on.</summary>
    <Collection("SearchControl")>
    Public Class SearchControlRuleTests

        ''' <summary>
        ''' Builds an 11-character prefix from "scr" and the first 8 hex digits of a fresh GUID ("N"
        ''' format has no hyphens); each test names its rows with it, so computers other tests put
        ''' in the shared database never match its name clause.
        ''' </summary>
        Private Shared Function Marker() As String
            Return "scr" & Guid.NewGuid().ToString("N").Substring(0, 8)
        End Function

        ''' <summary>A control on the computers whose name starts with the marker; gives the root.</summary>
        Private Shared Function OpenOn(m As String, ByRef c As SearchControl) As GroupNode
            ' Sets up the root's first clause as Name TextLike marker & "%", so every later
            ' condition is combined with "name starts with the marker"; the control is handed back
            ' through the ByRef parameter so the caller can close it.
            c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            Dim name = Ui.AddCondition(c, Ui.Root(c))
            Ui.PickProperty(c, name, "Computer.General.Name")
            Ui.PickOperation(c, name, Comparer.TextLike)
            Ui.EnterValue(name, m & "%")
            Return Ui.Root(c)
        End Function

        <Fact>
        Public Sub IsTrueAndIsFalse_AreABooleanFieldsOperations_AndFilterEachWay()
            ' c starts as Nothing because OpenOn fills it by reference.
            Dim m = Marker(), c As SearchControl = Nothing
            Dim server = Ui.NewComputer(m & "s", "Windows Server 2019")
            Dim desktop = Ui.NewComputer(m & "d", "Windows 10")
            Dim root = OpenOn(m, c)
            Dim clause = Ui.AddCondition(c, root)
            Ui.PickProperty(c, clause, "Computer.OS.IsServer")

            ' Picking a boolean property alone already sets IsTrue; no operation is picked before
            ' this check.
            Assert.Equal(ClauseTypeEnumHelper.IsTrue, CInt(clause.Operation))
            Assert.Equal({Ui.Text(Comparer.IsTrue), Ui.Text(Comparer.IsFalse)}, Ui.Captions(Ui.ClauseMenu(c, clause).Items))
            ' With no value entered, both the display value and the key are saved as the text
            ' NULL.
            Assert.Contains("<lmo>IsTrue</lmo><dv>NULL</dv><dk>NULL</dk>", c.GetXML())
            ' Only the server comes back, so the name clause and this one must both hold, and the
            ' server OS text must count as a server.
            Assert.Equal({server}, Ui.Run(c))
            Ui.PickOperation(c, clause, Comparer.IsFalse)
            Assert.Equal({desktop}, Ui.Run(c))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub HasRole_OffersTheDatabasesRoles_QuotedNamesToo_AndFocusMovesOnToTheValue()
            ' The role name is the marker followed by 's; the doubled quote in the SQL literal
            ' stores a single quote.
            Dim m = Marker(), c As SearchControl = Nothing, guid = System.Guid.NewGuid().ToString()
            Dim roleId = TestDatabase.Sql.ExecuteInsertGetIdentifier($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) VALUES ('{m}''s', '{guid}')")
            Dim web = Ui.NewComputer(m & "w", "Windows 10")
            Dim other = Ui.NewComputer(m & "o", "Windows 10")
            ' Only the web computer gets the role, so HasRole and NotHasRole split the two
            ' computers one each.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO ComputerRoleDefinitions (ComputerID, RoleDefinitionID, Type) VALUES ({web}, {roleId}, 1)")
            Dim root = OpenOn(m, c)
            Dim clause = Ui.AddCondition(c, root)
            Ui.PickProperty(c, clause, "Computer.EvvaLin.Roles")
            Assert.Equal({Ui.Text(Comparer.HasRole), Ui.Text(Comparer.NotHasRole)}, Ui.Captions(Ui.ClauseMenu(c, clause).Items))

            Ui.PickOperation(c, clause, Comparer.HasRole)
            Assert.Same(clause, c.FocusInfo.Node)
            ' Index 2 is the value element (0 is the field, 1 the operation), so picking HasRole
            ' moves focus on to the value.
            Assert.Equal(2, c.FocusInfo.ElementIndex)
            ' The combo entry whose text is the quoted name is entered as the value; the XML then
            ' shows the role's GUID as the key, so the entry carries that GUID along with the
            ' name.
            Ui.EnterValue(clause, Ui.ComboEntry(c, "Computer.EvvaLin.Roles", m & "'s"))
            Assert.Contains($"<lmo>HasRole</lmo><dv>{m}'s</dv><dk>{guid}</dk>", c.GetXML())
            Assert.Equal({web}, Ui.Run(c))
            Ui.PickOperation(c, clause, Comparer.NotHasRole)
            Assert.Equal({other}, Ui.Run(c))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub HasRole_ATypedRoleNameWithAQuote_KeepsItsClause()
            Dim m = Marker(), c As SearchControl = Nothing
            Dim root = OpenOn(m, c)
            Dim clause = Ui.AddCondition(c, root)
            Ui.PickProperty(c, clause, "Computer.EvvaLin.Roles")
            Ui.PickOperation(c, clause, Comparer.HasRole)
            ' Typed into the value editor, as when the role list is not to be had.
            Ui.EnterValue(clause, m & "'s")
            ' A typed name keeps its clause; only the name is checked here, since no combo entry
            ' supplies a key.
            Assert.Contains($"<lmo>HasRole</lmo><dv>{m}'s</dv>", c.GetXML())
            ' HasRole tests for a matched role id above 0; the NotHasRole check below expects the
            ' same expression compared with 0.
            Assert.Contains("IFNULL(crd1.RoleDefinitionId,0) >0", c.GetSQL())
            Ui.PickOperation(c, clause, Comparer.NotHasRole)
            Assert.Contains($"<lmo>NotHasRole</lmo><dv>{m}'s</dv>", c.GetXML())
            Assert.Contains("IFNULL(crd1.RoleDefinitionId,0) =0", c.GetSQL())
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub HasRole_OnAHyphenatedProperty_LeavesTheClausesPropertyAsItWas()
            ' The clause is built with no control, with a hyphen in the property name, and is then
            ' visited directly.
            Dim clause As New ClauseNode(Nothing) With {.Operation = CType(ClauseTypeEnumHelper.HasRole, DevExpress.Data.Filtering.Helpers.ClauseType),
                .FirstOperand = New DevExpress.Data.Filtering.OperandProperty("Due-Date")}
            clause.AdditionalOperands.Add(New DevExpress.Data.Filtering.OperandValue("Mail"))
            Dim processor As New CustomNodeToCriteriaProcessor
            Dim first = processor.Visit(clause).ToString()
            ' Visiting the same clause twice must give the same criteria text, and the property
            ' name must still be unchanged afterwards, so a visit does not rewrite the clause's
            ' operand.
            Assert.Equal(first, processor.Visit(clause).ToString())
            Assert.Equal("Due-Date", clause.FirstOperand.PropertyName)
        End Sub

        <Fact>
        Public Sub CollectionMatches_ListsTheCatalogsCollections_AndOffersOnlyThatCollectionsFields()
            Dim m = Marker(), c As SearchControl = Nothing
            Dim ntfs = Ui.NewComputer(m & "n", "Windows 10")
            Dim fat = Ui.NewComputer(m & "f", "Windows 10")
            ' The first computer has a FAT32 and an NTFS drive and the second has only FAT32, so
            ' an NTFS match must return the first computer even though it also has a non-matching
            ' drive.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO Drives (ComputerID, FileSystem) VALUES ({ntfs}, 'FAT32'), ({ntfs}, 'NTFS'), ({fat}, 'FAT32')")
            Dim root = OpenOn(m, c)
            Dim group = DirectCast(Ui.PickGroupMenu(c, root, "Add Group"), GroupNode)
            ' The group menu's first item is expected to be the Collection Matches submenu.
            Dim collections = DirectCast(Ui.GroupMenu(c, group).Items(0), DevExpress.Utils.Menu.DXSubMenuItem)
            Assert.Equal("Collection Matches", collections.Caption)
            Assert.Equal({"Applications", "Client.Passwords", "Drives", "Location.Passwords", "MemorySlots", "Processes", "Processors", "Services", "Tickets"}, Ui.Captions(collections.Items))

            Ui.PickGroupMenu(c, group, "Collection Matches", "Drives")
            Dim clause = Ui.AddCondition(c, group)
            ' Once the group matches Drives, its new clause's property menu must offer only fields
            ' under Computer.Drives.
            Dim offered = Ui.ColumnKeys(Ui.PropertyMenu(c, clause))
            Assert.Contains("Computer.Drives.FileSystem", offered)
            Assert.All(offered, Sub(k) Assert.StartsWith("Computer.Drives.", k))
            Ui.PickProperty(c, clause, "Computer.Drives.FileSystem")
            Ui.EnterValue(clause, "NTFS")
            ' The group is saved as an AnyMeetsNode that names the Drives collection.
            Assert.Contains("<st>AnyMeetsNode</st><lon>Drives</lon><lok>Drives</lok>", c.GetXML())
            Assert.Equal({ntfs}, Ui.Run(c))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub Refresh_ReloadsTheLookups_AndKeepsThemCombos()
            Dim m = Marker()
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            ' The role is added after the control has opened, so it can reach the combo only
            ' through a refresh.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) VALUES ('{m}', '{Guid.NewGuid()}')")
            ' A second pass makes sure a refresh run again still gives combos holding the same
            ' entries.
            For i = 1 To 2
                Ui.CallControl(c, "RefreshData", Nothing, EventArgs.Empty)
                Assert.Contains(m, Ui.ComboEntries(c, "Computer.EvvaLin.Roles").Select(Function(e) e.ToString()))
                ' The OS type combo has 3 entries after both refreshes, so reloading does not pile
                ' up duplicate entries.
                Assert.Equal(3, Ui.ComboEntries(c, "Computer.OS.Type").Length)
            Next
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub DateConditionWithoutValue_SavesNull_AndItsSqlRuns()
            Dim m = Marker(), c As SearchControl = Nothing
            Ui.NewComputer(m & "n", "Windows 10")
            Dim root = OpenOn(m, c)
            Dim clause = Ui.AddCondition(c, root)
            Ui.PickProperty(c, clause, "Computer.EvvaLin.LastContactDate")
            Assert.Contains("<lmo>Equals</lmo><dv>NULL</dv><dk>NULL</dk>", c.GetXML())
            ' The SQL compares with DATE('NULL'), which is NULL: no computer comes back, not even one
            ' never contacted.
            Assert.Empty(Ui.Run(c))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub LoadXML_ReadsEachFieldByItsKey_AndRefusesAnotherTargetsField()
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            ' The field has a display name and a key; the test title says the key, not the name,
            ' decides the field.
            Dim byKey = "<EvvaLinAbstractSearch><asn><st>AndNode</st><cn><asn><st>ComparisonNode</st><lon>Operating system</lon><lok>Computer.OS.Type</lok><lmo>Equals</lmo><dv>Linux</dv><dk>3</dk></asn></cn></asn></EvvaLinAbstractSearch>"
            c.LoadXML(byKey)
            Assert.Contains("<lmo>Equals</lmo><dv>Linux</dv><dk>3</dk>", c.GetXML())
            ' The SQL compares with the stored key '3', not the shown text Linux.
            Assert.Contains("= '3'", c.GetSQL())

            ' Swapping in a field of the Contact target must make loading fail, with the unknown
            ' key in the message.
            Dim ex = Assert.ThrowsAny(Of Exception)(Sub() c.LoadXML(byKey.Replace("Computer.OS.Type", "Contact.FirstName")))
            Assert.Contains("Unknown property:Contact.FirstName", ex.Message)
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub LoadedNegatedClause_SitsInItsGroup_AndItsRemoveTakesItOut()
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            c.LoadXML(SearchControlJobTests.Saved)
            ' In the saved search, the root's sixth sub node is a group whose first clause is the
            ' negated one.
            Dim negated = DirectCast(DirectCast(Ui.Root(c).SubNodes(5), GroupNode).SubNodes(0), ClauseNode)
            ' A loaded clause must have its parent set, or removing it could not take it out of
            ' the group.
            Assert.NotNull(negated.ParentNode)
            Ui.ClickElement(c, negated, 3, ElementType.NodeRemove)
            ' The negated clause held the value lab%, so that text is gone from the XML once it is
            ' removed.
            Assert.DoesNotContain("lab%", c.GetXML())
            Ui.Close(c)
        End Sub

    End Class

End Namespace
