Imports VelbeNor.Tests.Data

Namespace Computers

    ''' <summary>One test per job of the computers repository, through ManagedSqlContext.Computers().</summary>
    Public Class ComputerJobTests

        Friend Shared Sql As IManagedSqlRepository = TestDatabase.Sql

        ''' <summary>A computer row of its own, with its own client and location.</summary>
        Friend Shared Function NewComputer(ctx As ManagedSqlContext, Optional flags As Long = 0) As ManagedComputer
            ' Each computer gets a name of "pc" plus 8 hex digits, and a new client row and
            ' location row inserted with all-default values. That lets GetAllByClientId and
            ' GetAllByLocationId be checked with Single. Create is expected to fill ComputerId on
            ' the object passed in.
            Dim c As New ManagedComputer With {.Name = "pc" & Guid.NewGuid.ToString("N").Substring(0, 8), .Flags = flags, .TotalMemory = 4096,
                .ClientId = Sql.ExecuteInsertGetIdentifier("INSERT INTO Clients () VALUES ()"),
                .LocationId = Sql.ExecuteInsertGetIdentifier("INSERT INTO Locations () VALUES ()")}
            ctx.Computers().Create(c)
            Return c
        End Function

        ''' <summary>
        ''' Gives the default "D" format, with hyphens. That is the text form stored in the GUID
        ''' columns and compared with RoleGuid and ExtraFieldGuid below.
        ''' </summary>
        Friend Shared Function NewGuid() As String
            Return Guid.NewGuid.ToString
        End Function

        <Fact>
        Public Sub Computers_CreateReadUpdateDelete_AndAsync()
            Dim ctx = TestDatabase.NewContext()
            Dim repo = ctx.Computers()
            Dim c = NewComputer(ctx)
            Assert.True(c.ComputerId > 0)
            Assert.Equal(c.Name, repo.GetByComputerId(c.ComputerId).Name)
            Assert.Equal(c.ComputerId, repo.GetAllByClientId(c.ClientId).Single.ComputerId)
            Assert.Equal(c.ComputerId, repo.GetAllByLocationId(c.LocationId).Single.ComputerId)
            Assert.Contains(repo.GetAll(), Function(x) x.ComputerId = c.ComputerId)

            c.Name = "renamed"
            ' The apostrophe in "it's" checks that Update stores a quote character intact.
            c.Comment = "it's"
            repo.Update(c)
            Dim read = repo.GetByComputerId(c.ComputerId)
            Assert.Equal("renamed", read.Name)
            Assert.Equal("it's", read.Comment)

            c.Name = "async"
            repo.UpdateAsync(c).Wait()
            Assert.Contains(repo.GetAllAsync().Result, Function(x) x.ComputerId = c.ComputerId AndAlso x.Name = "async")
            ' This computer has no client or location set. CreateAsync must return an identifier
            ' above the first computer's, and DeleteAsync must report one affected row.
            Dim second As New ManagedComputer With {.Name = "second", .Flags = 0, .TotalMemory = 0}
            Assert.True(repo.CreateAsync(second).Result > c.ComputerId)
            Assert.Equal(1, repo.DeleteAsync(second).Result)

            repo.Delete(c)
            ' After Delete, a lookup by the old id gives Nothing rather than throwing.
            Assert.Null(repo.GetByComputerId(c.ComputerId))
        End Sub

        <Fact>
        Public Sub Inventory_SavedAndReadPerComputer()
            Dim ctx = TestDatabase.NewContext()
            Dim repo = ctx.Computers()
            Dim id = NewComputer(ctx).ComputerId

            ' Each save returns the number of rows written for the computer: 1 chassis, 2 memory
            ' slots, 1 processor.
            Assert.Equal(1, repo.SaveAllInventoryChassis(id, {New ManagedComputerChassis With {.Manufacturer = "Acme", .ChassisLock = 1, .HeightUnits = 2, .DateUpdated = #1/2/2020#}}))
            Assert.Equal(2, repo.SaveAllInventoryMemorySlots(id, {New ManagedComputerMemorySlot With {.SlotHande = 1, .Size = 4096, .Speed = 2400}, New ManagedComputerMemorySlot With {.SlotHande = 2, .Size = 2048, .Speed = 1600}}))
            Assert.Equal(1, repo.SaveAllInventoryProcessors(id, {New ManagedComputerProcessor With {.ProcessorHandle = 7, .Name = "cpu", .Speed = 2400, .Cores = 4, .Is64Bit = True}}))
            ' A second save replaces the computer's rows.
            Assert.Equal(1, repo.SaveAllInventoryMemorySlots(id, {New ManagedComputerMemorySlot With {.SlotHande = 3, .Size = 8192, .Speed = 3200, .Bank = "B"}}))

            ' Single passes only because the second memory-slot save replaced both earlier slots
            ' with slot 3.
            Dim chassis = repo.GetAllInventoryChassis(id).Single
            Assert.Equal("Acme", chassis.Manufacturer)
            Assert.Equal(2, chassis.HeightUnits)
            Assert.Equal(#1/2/2020#, chassis.DateUpdated.Value)
            Dim slot = repo.GetAllInventoryMemorySlots(id).Single
            ' Size and Speed go through CInt so the three values can be compared as one Integer
            ' array.
            Assert.Equal({3, 8192, 3200}, {slot.SlotHande, CInt(slot.Size), CInt(slot.Speed)})
            Assert.Equal("B", slot.Bank)
            Dim cpu = repo.GetAllInventoryProcessors(id).Single
            Assert.Equal({7, 2400, 4}, {cpu.ProcessorHandle, CInt(cpu.Speed), CInt(cpu.Cores)})
            Assert.True(cpu.Is64Bit)
            ' IsEnabled was never set on the processor and must read back false.
            Assert.False(cpu.IsEnabled)

            ' These tables have no save method in this test, so their rows are inserted directly
            ' and then read back through the repository.
            Sql.ExecuteStatement($"INSERT INTO Drives (ComputerID, Letter, Size, Free, SSD) VALUES ({id}, 'C:', 500, 100, 1);" &
                $"INSERT INTO Inv_Devices (ComputerID, Name) VALUES ({id}, 'dev');" &
                $"INSERT INTO Inv_NetworkCard (ComputerID, Mac, DHCPEnabled) VALUES ({id}, 'AA', 1);" &
                $"INSERT INTO Inv_VideoCard (ComputerID, VideoProcessor, Memory, BitsPerPixel) VALUES ({id}, 'gpu', '512', 32);" &
                $"INSERT INTO Processes (ComputerID, Name, Modules, MemSize) VALUES ({id}, 'p', 'a.dll:b.dll', 5000000000);" &
                $"INSERT INTO Software (ComputerID, Name, Size) VALUES ({id}, 'app', 157286400)")
            Dim drive = repo.GetAllInventoryDrives(id).Single
            Assert.Equal({"C:", "500"}, {drive.Letter, CStr(drive.Size)})
            Assert.True(drive.SSD)
            Assert.Equal("dev", repo.GetAllInventoryDevices(id).Single.Name)
            Assert.True(repo.GetAllInventoryNetworkCards(id).Single.DHCPEnabled)
            Assert.Equal(32, repo.GetAllInventoryVideoCards(id).Single.BitsPerPixel)
            Dim proc = repo.GetAllInventoryProcesses(id).Single
            ' 5000000000 is above the Int32 range, so MemSize must come back as a Long. The module
            ' text 'a.dll:b.dll' is expected to split on the colon into 2 modules.
            Assert.Equal(5000000000L, proc.MemSize)
            Assert.Equal(2, proc.Modules.Count)
            ' The stored size 157286400 divided by 1048576 bytes per MB is 150, the expected
            ' SizeMB.
            Assert.Equal(150, repo.GetAllInventorySoftware(id).Single.SizeMB)
        End Sub

        <Fact>
        Public Sub Roles_DetectedAndOptionLists()
            Dim ctx = TestDatabase.NewContext()
            Dim id = NewComputer(ctx).ComputerId
            Dim guids = Enumerable.Range(0, 4).Select(Function(i) NewGuid()).ToArray
            Dim roleIds = guids.Select(Function(g, i) Sql.ExecuteInsertGetIdentifier($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) VALUES ('role{i}', '{g}')")).ToArray
            ' Type 1 counts undetected; type 2 never; others only while detected.
            Sql.ExecuteStatement($"INSERT INTO ComputerRoleDefinitions (ComputerID, RoleDefinitionID, Type, CurrentlyDetected) VALUES " &
                $"({id},{roleIds(0)},1,0),({id},{roleIds(1)},0,1),({id},{roleIds(2)},2,1),({id},{roleIds(3)},0,0)")

            ' Of the four rows, role0 (type 1, undetected) and role1 (type 0, detected) qualify.
            ' role2 is type 2 and role3 is undetected. Ordering by name makes role0 first. Only
            ' role0, the type 1 row, is expected to be manually assigned.
            Dim roles = ctx.Computers().GetAllDetectedRoles(id).OrderBy(Function(r) r.RoleName).ToList
            Assert.Equal({"role0", "role1"}, roles.Select(Function(r) r.RoleName))
            Assert.Equal({True, False}, roles.Select(Function(r) r.IsManuallyAssigned))
            Assert.Equal(guids(1), roles(1).RoleGuid)

            ' The option lists include every definition, whether detected or not. One is keyed by
            ' detection GUID, the other by the numeric id as text.
            Assert.Contains(New KeyValuePair(Of String, String)(guids(2), "role2"), ctx.RoleDefinitions().GetOptionListByGuid())
            Assert.Contains(New KeyValuePair(Of String, String)(roleIds(3).ToString, "role3"), ctx.RoleDefinitions().GetOptionListById())
        End Sub

        ''' <summary>Two FORM=1 fields with defaults (ID 0); the computer has its own value for the first,
        ''' which is made last so that its default is not the last row read.</summary>
        Friend Shared Function NewExtraFields(id As Integer) As String()
            Dim f = {NewGuid(), NewGuid()}
            ' The GUIDs are inserted in reverse, so f(0)'s ExtraField row gets the higher
            ' identifier. Reversing the ids back keeps ids(i) paired with f(i).
            Dim ids = f.Reverse.Select(Function(g) Sql.ExecuteInsertGetIdentifier($"INSERT INTO ExtraField (LTGuid, Name, Form) VALUES ('{g}', 'n{g}', 1)")).ToArray.Reverse.ToArray
            ' Rows with ID 0 are the defaults. The computer's own row overrides only the first
            ' field.
            Sql.ExecuteStatement($"INSERT INTO ExtraFieldData (ID, ExtraFieldId, Value) VALUES (0,{ids(0)},'default1'),(0,{ids(1)},'default2'),({id},{ids(0)},'own1')")
            Return f
        End Function

        <Fact>
        Public Sub ExtraFields_DataNamesAndPreview()
            Dim ctx = TestDatabase.NewContext()
            Dim repo = ctx.Computers()
            Dim c = NewComputer(ctx)
            Dim f = NewExtraFields(c.ComputerId)

            ' Field f(0) must show the computer's own "own1". Field f(1) has no own row and falls
            ' back to "default2".
            Dim data = repo.GetExtraFieldData(c.ComputerId)
            Assert.Equal("own1", data.Single(Function(d) d.ExtraFieldGuid = f(0)).ExtraFieldValue)
            Assert.Equal("default2", data.Single(Function(d) d.ExtraFieldGuid = f(1)).ExtraFieldValue)
            ' The dynamic map pairs the GUID key "Computer.Edf.<guid>" with a display form built
            ' from the field's name, "n" plus the GUID.
            Assert.Contains(New KeyValuePair(Of String, String)("Computer.Edf." & f(1), "Computer.Edf.n" & f(1)), repo.GetDynamicFieldMapNames())

            ' A preview column can name an extra field as "edf." plus its name. A comma list of
            ' columns such as "Name,OS" gives an empty string.
            Assert.Equal("own1", repo.GetColumnPreviewData("edf.n" & f(0), c.ComputerId))
            Assert.Equal(c.Name, repo.GetColumnPreviewData("Name", c.ComputerId))
            Assert.Equal("", repo.GetColumnPreviewData("Name,OS", c.ComputerId))
        End Sub

        <Fact>
        Public Sub Catalog_FixedEdfClientAndLocationEntries()
            Dim ctx = TestDatabase.NewContext()
            Dim f = NewExtraFields(NewComputer(ctx).ComputerId)
            ' The cast is needed because this lookup is called on ManagedSqlComputerRepository.
            ' The later call without the argument must return the very same dictionary instance,
            ' as Assert.Same checks.
            Dim catalog = CType(ctx.Computers(), ManagedSqlComputerRepository).GetObjectModelLookupInformation(True)

            Assert.Equal("Computers.AssetTag", catalog("Computer.Asset.Tag").FieldAccess)
            Assert.Equal("Computer.Extra Data Field.Default.n" & f(0), catalog("Computer.Edf." & f(0)).ObjectModelText)
            ' Extra-field entries carry the field's name under "Extra Data Field.Default" in the
            ' object-model text and have an empty FieldAccess. Client fields map to Clients
            ' columns.
            Assert.Equal("", catalog("Computer.Edf." & f(0)).FieldAccess)
            Assert.Equal("Clients.City", catalog("Computer.Client.Address.City").FieldAccess)
            Assert.Equal("Computer.Location.Address.City", catalog("Computer.Location.Address.City").ObjectModelKey)
            Assert.Same(catalog, CType(ctx.Computers(), ManagedSqlComputerRepository).GetObjectModelLookupInformation())
        End Sub

        <Fact>
        Public Sub ManagedComputer_FieldMapsXmlAndDerivedValues()
            Dim ctx = TestDatabase.NewContext()
            Dim id = NewComputer(ctx, 2048).ComputerId
            Dim f = NewExtraFields(id)
            ctx.Computers().SaveAllInventoryProcessors(id, {New ManagedComputerProcessor With {.Speed = 2400, .Manufacturer = "Intel"}})
            ' The OS row names D as the system drive, so SystemSize is D:'s 300 and DataSize is
            ' E:'s 200. The version parts 6 and 3 give the numeric 6.3.
            Sql.ExecuteStatement($"INSERT INTO Drives (ComputerID, Letter, Size) VALUES ({id}, 'D:', 300), ({id}, 'E:', 200);" &
                $"INSERT INTO Inv_OperatingSystem (ComputerID, SystemDrive, MajorVersion, MinorVersion) VALUES ({id}, 'D', 6, 3)")
            Dim c = ctx.Computers().GetByComputerId(id)

            ' GetValueFromFieldMap takes the context so it can resolve extra fields, drive totals
            ' and processor data by key.
            Assert.Equal("own1", c.GetValueFromFieldMap("Computer.Edf." & f(0), ctx))
            Assert.Equal(2, c.GetValueFromFieldMap("Computer.DriveInformation.Count", ctx))
            Assert.Equal(300L, c.GetValueFromFieldMap("Computer.DriveInformation.SystemSize", ctx))
            Assert.Equal(200L, c.DriveInformation.DataSize)
            Assert.Equal("Intel", c.GetValueFromFieldMap("Computer.ProcessorInformation.ProcessorType", ctx))
            Assert.Equal(6.3, c.OSVersionNumeric)
            Assert.True(c.IsVirtual)
            Assert.False(c.IsProbe)

            Dim doc As New XmlDocument
            Dim node = doc.AppendChild(doc.CreateElement("Computer"))
            ' StoreInXml writes into the Computer element, and RetrieveFromXml reads it back into
            ' a blank computer. Ids, name, flags 2048 and TotalMemory 4096 from NewComputer must
            ' all survive the round trip.
            c.StoreInXml(node)
            Dim back As New ManagedComputer
            back.RetrieveFromXml(node)
            Assert.Equal({c.ComputerId, c.ClientId, c.LocationId}, {back.ComputerId, back.ClientId, back.LocationId})
            Assert.Equal({c.Name, "2048", "4096"}, {back.Name, back.Flags.ToString, back.TotalMemory.ToString})
        End Sub

    End Class

End Namespace
