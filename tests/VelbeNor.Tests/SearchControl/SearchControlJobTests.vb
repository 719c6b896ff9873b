Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Repository
Imports VelbeNor.EvvaLinXpress.Control
Imports VelbeNor.Tests.Data
Imports Comparer = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum
Imports Ui = VelbeNor.Tests.SearchControlTests.SearchUi

Namespace SearchControlTests

    ''' <summary>The search control's jobs: the control in a Form, worked through its own menus.</summary>
    <Collection("SearchControl")>
    Public Class SearchControlJobTests

        ''' <summary>
        ''' Reads each target's catalog straight from its repository, the list the control's columns
        ''' are checked against. Case Else serves Contact and any other value.
        ''' </summary>
        Private Shared Function CatalogOf(type As Enums.AbstractSearchTargets) As Dictionary(Of String, EvvaLinObjectModelInformation)
            Dim ctx = TestDatabase.NewContext()
            Select Case type
                Case Enums.AbstractSearchTargets.Computer : Return DirectCast(ctx.Computer(), ManagedSqlComputerRepository).GetObjectModelLookupInformation(False)
                Case Enums.AbstractSearchTargets.NetworkDevice : Return DirectCast(ctx.NetworkDevices(), ManagedSqlNetworkDeviceRepository).GetObjectModelLookupInformation(False)
                Case Enums.AbstractSearchTargets.MobileDevice : Return DirectCast(ctx.MobileDevices(), ManagedSqlMobileDeviceRepository).GetObjectModelLookupInformation(False)
                Case Else : Return DirectCast(ctx.Contacts(), ManagedSqlContactRepository).GetObjectModelLookupInformation(False)
            End Select
        End Function

        <Fact>
        Public Sub Open_EachTargetShowsOneFieldPerCatalogEntry_WithAnEditorPerDataType()
            ' The control is opened and closed once for every target value.
            For Each type As Enums.AbstractSearchTargets In [Enum].GetValues(GetType(Enums.AbstractSearchTargets))
                Dim c = Ui.Open(type)
                Dim catalog = CatalogOf(type)
                Dim columns = c.FilterColumns.Cast(Of FilterColumn)().ToList()
                ' The control keeps the catalog's order: keys become field names and
                ' ObjectModelText becomes captions.
                Assert.Equal(catalog.Keys, columns.Select(Function(col) col.FieldName))
                Assert.Equal(catalog.Values.Select(Function(i) i.ObjectModelText), columns.Select(Function(col) col.ColumnCaption))
                For Each col In columns
                    Dim info = catalog(col.FieldName)
                    ' The editor is chosen in order: a lookup gives a combo whatever the data
                    ' type, then Boolean gives a check box, Date a date editor, Number a spin
                    ' editor, and anything else plain text.
                    Dim expected As Type = GetType(RepositoryItemTextEdit)
                    If info.DataLookup <> "" Then
                        expected = GetType(RepositoryItemComboBox)
                    ElseIf info.DataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean Then
                        expected = GetType(RepositoryItemCheckEdit)
                    ElseIf info.DataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeDate Then
                        expected = GetType(RepositoryItemDateEdit)
                    ElseIf info.DataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber Then
                        expected = GetType(RepositoryItemSpinEdit)
                    End If
                    Assert.IsType(expected, col.ColumnEditor)
                Next
                Ui.Close(c)
            Next
            ' A KVP lookup lists its entries; no type (0) opens the computer's fields.
            Dim computer = Ui.Open(0)
            ' The combo lists the KVP entries in their lookup order.
            Assert.Equal({"Windows", "Apple", "Linux"}, Ui.ComboEntries(computer, "Computer.OS.Type").Select(Function(e) e.ToString()))
            Assert.Equal(CatalogOf(Enums.AbstractSearchTargets.Computer).Count, computer.FilterColumns.Count)
            Ui.Close(computer)
        End Sub

        <Fact>
        Public Sub Menus_BuildAndOrNotSearch_GivesItsXmlAndSql()
            ' A short unique prefix makes the "m%" name clause match only this test's four
            ' computers.
            Dim m = "scm" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim linuxSmall = Ui.NewComputer(m & "a", "Ubuntu Linux", 4096)
            Dim windowsBig = Ui.NewComputer(m & "b", "Windows 10", 16384)
            Ui.NewComputer(m & "c", "Ubuntu Linux", 16384)
            Ui.NewComputer(m & "old", "Windows 10", 4096)
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            Dim root = Ui.Root(c)

            ' Every step goes through the control's own menus and editors, the same path a user
            ' takes.
            Dim name = Ui.AddCondition(c, root)
            Ui.PickProperty(c, name, "Computer.General.Name")
            Ui.PickOperation(c, name, Comparer.TextLike)
            Ui.EnterValue(name, m & "%")
            ' "Add Group" returns the new group. Its kind is then set from that group's own menu:
            ' "Or" here, "Not And" below.
            Dim anyOf = DirectCast(Ui.PickGroupMenu(c, root, "Add Group"), GroupNode)
            Ui.PickGroupMenu(c, anyOf, "Or")
            Dim os = Ui.AddCondition(c, anyOf)
            Ui.PickProperty(c, os, "Computer.OS.Type")
            ' The value is the combo's KVP entry, so the XML stores "Windows" as the value and its
            ' key "1" as the data key.
            Ui.EnterValue(os, Ui.ComboEntry(c, "Computer.OS.Type", "Windows"))
            Dim memory = Ui.AddCondition(c, anyOf)
            Ui.PickProperty(c, memory, "Computer.Hardware.MemoryTotal.GB")
            Ui.PickOperation(c, memory, Comparer.LessThan)
            ' The memory field uses a spin editor, so a Decimal is entered.
            Ui.EnterValue(memory, 8D)
            Dim noneOf = DirectCast(Ui.PickGroupMenu(c, root, "Add Group"), GroupNode)
            Ui.PickGroupMenu(c, noneOf, "Not And")
            Dim old = Ui.AddCondition(c, noneOf)
            Ui.PickProperty(c, old, "Computer.General.Name")
            Ui.PickOperation(c, old, Comparer.Contains)
            Ui.EnterValue(old, "old")

            ' The screen's root group is wrapped in an outer And root in the XML. "Not And" is
            ' written as a NotNode holding the clause directly. For typed text, dv and dk both
            ' carry the text.
            Assert.Equal("<EvvaLinAbstractSearch><asn><st>AndNode</st><cn><asn><st>AndNode</st><cn>" &
                $"<asn><st>ComparisonNode</st><lon>Computer.General.Name</lon><lok>Computer.General.Name</lok><lmo>TextLike</lmo><dv>{m}%</dv><dk>{m}%</dk></asn>" &
                "<asn><st>OrNode</st><cn><asn><st>ComparisonNode</st><lon>Computer.OS.Type</lon><lok>Computer.OS.Type</lok><lmo>Equals</lmo><dv>Windows</dv><dk>1</dk></asn>" &
                "<asn><st>ComparisonNode</st><lon>Computer.Hardware.MemoryTotal.GB</lon><lok>Computer.Hardware.MemoryTotal.GB</lok><lmo>LessThan</lmo><dv>8</dv><dk>8</dk></asn></cn></asn>" &
                "<asn><st>NotNode</st><cn><asn><st>ComparisonNode</st><lon>Computer.General.Name</lon><lok>Computer.General.Name</lok><lmo>Contains</lmo><dv>old</dv><dk>old</dk></asn></cn></asn>" &
                "</cn></asn></cn></asn></EvvaLinAbstractSearch>", c.GetXML())
            ' a is under 8 GB and b is Windows, so both meet the Or group. c meets neither Or
            ' clause, and "old" is removed by the Not group.
            Assert.Equal({linuxSmall, windowsBig}, Ui.Run(c))
            Dim holder = c.GetSQLInformationHolder()
            Assert.Equal("Computers", holder.BaseTableName)
            ' The Contains clause becomes an Instr test in the WHERE part.
            Assert.Contains("Instr(Computers.Name,'old') > 0", holder.WhereStatement.ToString())
            ' GetSQL adds a column for each searched field, aliased by its key. Passing False
            ' leaves those columns out.
            Assert.Contains("as `Computer.OS.Type`", c.GetSQL())
            Assert.DoesNotContain("as `Computer.OS.Type`", c.GetSQL(False))
            Ui.Close(c)
        End Sub

        ''' <summary>A saved search with a collection group, a role, a combo value, a date and a negated
        ''' clause, as GetXML writes them.</summary>
        Friend Const Saved As String = "<EvvaLinAbstractSearch><asn><st>AndNode</st><cn><asn><st>OrNode</st><cn>" &
            "<asn><st>AnyMeetsNode</st><lon>Drives</lon><lok>Drives</lok><cn><asn><st>ComparisonNode</st><lon>Computer.Drives.FileSystem</lon><lok>Computer.Drives.FileSystem</lok><lmo>Equals</lmo><dv>NTFS</dv><dk>NTFS</dk></asn></cn></asn>" &
            "<asn><st>ComparisonNode</st><lon>Computer.EvvaLin.Roles</lon><lok>Computer.EvvaLin.Roles</lok><lmo>NotHasRole</lmo><dv>Mail</dv><dk>0f8fad5b-d9cb-469f-a165-70867728950e</dk></asn>" &
            "<asn><st>ComparisonNode</st><lon>Computer.OS.Type</lon><lok>Computer.OS.Type</lok><lmo>NotEqual</lmo><dv>Apple</dv><dk>2</dk></asn>" &
            "<asn><st>ComparisonNode</st><lon>Computer.EvvaLin.LastContactDate</lon><lok>Computer.EvvaLin.LastContactDate</lok><lmo>GreaterThan</lmo><dv>2024/03/05</dv><dk>2024/03/05</dk></asn>" &
            "<asn><st>ComparisonNode</st><lon>Computer.OS.IsServer</lon><lok>Computer.OS.IsServer</lok><lmo>IsTrue</lmo><dv>NULL</dv><dk>NULL</dk></asn>" &
            "<asn><st>NotNode</st><cn><asn><st>ComparisonNode</st><lon>Computer.General.Name</lon><lok>Computer.General.Name</lok><lmo>TextLike</lmo><dv>lab%</dv><dk>lab%</dk></asn></cn></asn>" &
            "</cn></asn></cn></asn></EvvaLinAbstractSearch>"

        <Fact>
        Public Sub LoadXML_PutsASavedSearchBackOnScreen_ClearSearchAndUpdateTargetType()
            ' Of two lab computers on Darwin with no drives, contact or server OS, only the one
            ' without the Mail role meets a clause of the saved search.
            Dim m = "lab" & Guid.NewGuid().ToString("N").Substring(0, 8), mail = "0f8fad5b-d9cb-469f-a165-70867728950e"
            ' The role is inserted only when absent, because its GUID is fixed and another run may
            ' already have added it.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) SELECT 'Mail', '{mail}' FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM RoleDefinitions WHERE RoleDetectionGuid = '{mail}')")
            Dim withMail = Ui.NewComputer(m & "a", "Darwin")
            Dim without = Ui.NewComputer(m & "b", "Darwin")
            ' Only withMail gets the Mail role.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO ComputerRoleDefinitions (ComputerID, RoleDefinitionID, Type) SELECT {withMail}, RoleDefinitionID, 1 FROM RoleDefinitions WHERE RoleDetectionGuid = '{mail}'")
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            c.LoadXML(Saved)
            ' Loading and writing back give identical text, so the saved form is stable.
            Assert.Equal(Saved, c.GetXML())
            Dim anyOf = DirectCast(Ui.Root(c), GroupNode)
            ' On screen the root is the Or group, without the outer And, and it holds its six
            ' clauses.
            Assert.Equal(6, anyOf.SubNodes.Count)
            Dim doc As New XmlDocument
            doc.LoadXml(Saved)
            c.ClearSearch()
            ' Loads again through the XmlDocument overload after clearing, with the same result.
            c.LoadXML(doc)
            Assert.Equal(Saved, c.GetXML())
            ' The Intersect limits the check to this test's two rows, since other computers in the
            ' database may meet the Or. Only the one without Mail meets NotHasRole.
            Assert.Equal({without}, Ui.Run(c).Intersect({withMail, without}))

            ' Setting the same target keeps the loaded search.
            c.UpdateTargetType(Enums.AbstractSearchTargets.Computer)
            Assert.Equal(Saved, c.GetXML())
            c.ClearSearch()
            Assert.Equal("", c.GetSQL())
            Assert.Null(c.GetSQLInformationHolder())
            ' After ClearSearch, GetSQL gives empty text, the holder is Nothing, and the XML is an
            ' empty And root.
            Assert.Equal("<EvvaLinAbstractSearch><asn><st>AndNode</st></asn></EvvaLinAbstractSearch>", c.GetXML())

            c.LoadXML(Saved)
            ' Switching to another target drops the search and reloads the columns with that
            ' target's fields.
            c.UpdateTargetType(Enums.AbstractSearchTargets.Contact)
            Assert.Equal("", c.GetSQL())
            Assert.All(c.FilterColumns.Cast(Of FilterColumn)(), Sub(col) Assert.StartsWith("Contact.", col.FieldName))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub FilterStringAndFilterCriteria_SetTheSearchAndGiveItBack()
            Dim m = "scf" & Guid.NewGuid().ToString("N").Substring(0, 8)
            Dim small = Ui.NewComputer(m & "a", "Windows 10", 4096)
            Ui.NewComputer(m & "b", "Windows 10", 16384)
            Dim text = $"([Computer.General.Name] Like '{m}%' And [Computer.Hardware.MemoryTotal.GB] < 8)"
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            ' Setting the criteria text builds the same tree as the menus. The GB value 8 ends up
            ' as both value and data key.
            c.FilterString = text
            Assert.Equal(text, c.FilterString)
            Assert.Contains("<lmo>LessThan</lmo><dv>8</dv><dk>8</dk>", c.GetXML())
            Assert.Equal({small}, Ui.Run(c))

            Dim criteria = c.FilterCriteria
            c.ClearSearch()
            Assert.Equal("", c.FilterString)
            ' The criteria object taken before clearing restores the same text and the same rows.
            c.FilterCriteria = criteria
            Assert.Equal(text, c.FilterString)
            Assert.Equal({small}, Ui.Run(c))
            Ui.Close(c)
        End Sub

        <Fact>
        Public Sub RightClick_OffersRefreshThenTheHostsEntries()
            Dim c = Ui.Open(Enums.AbstractSearchTargets.Computer)
            Dim picked As DevExpress.Utils.Menu.DXMenuItem = Nothing
            ' Host entries are listed after the built-in Refresh. The handler gets the clicked
            ' menu item as sender.
            c.AddEntryToContextMenu("Open selected", Sub(sender, e) picked = DirectCast(sender, DevExpress.Utils.Menu.DXMenuItem))
            Dim entries = Ui.RightClick(c)
            Assert.Equal({"Refresh", "Open selected"}, entries.Select(Function(i) i.Text))
            entries(1).PerformClick()
            Assert.Equal("Open selected", picked.Caption)

            Dim role = "scm" & Guid.NewGuid().ToString("N").Substring(0, 8)
            ' This role is added after the control opened. Refresh reloads the lookups, so the
            ' Roles combo then lists it.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) VALUES ('{role}', '{Guid.NewGuid()}')")
            Ui.RightClick(c)(0).PerformClick()
            Assert.Contains(role, Ui.ComboEntries(c, "Computer.EvvaLin.Roles").Select(Function(e) e.ToString()))
            Ui.Close(c)
        End Sub

    End Class

End Namespace
