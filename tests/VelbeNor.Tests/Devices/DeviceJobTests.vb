Imports VelbeNor.Tests.Data

Namespace Devices

    ''' <summary>The device and ticket jobs through ManagedSqlContext, each on rows it makes itself.</summary>
    Public Class DeviceJobTests
        ''' <summary>
        ''' xUnit builds a new instance of the class for each test, so every test gets its own
        ''' context. The context is built over the shared repository passed twice.
        ''' </summary>
        Private ReadOnly ctx As ManagedSqlContext = TestDatabase.NewContext()
        ''' <summary>
        ''' Shared raw SQL repository, used to insert rows directly so that the repositories under
        ''' test only have to read them back.
        ''' </summary>
        Private ReadOnly sql As ManagedSqlRepository = TestDatabase.Sql

        ''' <summary>
        ''' Returns a two-element array: element 0 is a new client id and element 1 a new location
        ''' owned by that client. Fresh rows on each call keep client and location queries from
        ''' seeing other tests' devices.
        ''' </summary>
        Private Function NewClientAndLocation() As Integer()
            Dim clientId = sql.ExecuteInsertGetIdentifier("INSERT INTO Clients (Name) VALUES ('devices')")
            ' The location's ClientID is the client just inserted, so a device filed under both
            ' ids can be found by either query.
            Return {clientId, sql.ExecuteInsertGetIdentifier($"INSERT INTO locations (ClientID, Name) VALUES ({clientId}, 'loc')")}
        End Function

        Private Function NewMobile(clientId As Integer, locationId As Integer, withInfo As Boolean) As Integer
            ' The codes OsType 1, DeviceType 2 and PropertyStatus 1 are what the first test
            ' expects to read back as Android, Tablet and InUse.
            Dim id = sql.ExecuteInsertGetIdentifier($"INSERT INTO mobiledevices (ClientID, LocationID, OsType, DeviceType, PropertyStatus, UDID) VALUES ({clientId}, {locationId}, 1, 2, 1, 'udid')")
            ' Without this mobiledeviceinfo row the device has only its base row. CpuTotal 4 and
            ' TotalMemory 2048 become CPUCoreCount and TotalMemory on the read device.
            If withInfo Then sql.ExecuteStatement($"INSERT INTO mobiledeviceinfo (MobileID, DeviceName, CpuTotal, TotalMemory) VALUES ({id}, 'phone', 4, 2048)")
            Return id
        End Function

        ''' <summary>Runs each catalog entry of the device itself (not client/location) against the schema.</summary>
        Private Sub AssertCatalogSqlRuns(catalog As Dictionary(Of String, EvvaLinObjectModelInformation), prefix As String, table As String)
            ' Skips entries with no FieldAccess, since there is nothing to select. Also skips keys
            ' under the Client and Location branches, so only the device's own fields are checked.
            For Each info In catalog.Values.Where(Function(i) i.FieldAccess <> "" AndAlso Not i.ObjectModelKey.StartsWith(prefix & ".Client.") AndAlso Not i.ObjectModelKey.StartsWith(prefix & ".Location."))
                ' RelatedTable holds "table|condition", and the pipe becomes " ON ". For example
                ' "X|a=b" turns into " LEFT JOIN X ON a=b", and an empty value adds no join.
                Dim join = If(info.RelatedTable = "", "", " LEFT JOIN " & info.RelatedTable.Replace("|", " ON "))
                ' LIMIT 1 keeps each query small. The check is only that every generated SELECT
                ' runs against the schema and yields a data set; the rows are not inspected.
                Assert.NotNull(sql.RetrieveDataSet($"SELECT {info.FieldAccess} FROM {table}{join} LIMIT 1"))
            Next
        End Sub

        <Fact>
        Public Sub MobileDevices_ReadUpdateAppsPreviewAndCatalog()
            ' other is a second client and location, used as the target when the device is moved
            ' below.
            Dim cl = NewClientAndLocation(), other = NewClientAndLocation()
            Dim id = NewMobile(cl(0), cl(1), True)
            Dim appId = sql.ExecuteInsertGetIdentifier("INSERT INTO MobileAndroidAppLookup (AppName, AppVersion) VALUES ('Maps', '2.1')")
            ' The app is tied to the device through MobileAndroidInstalledApps, which links
            ' MobileId to the AppId of the lookup row.
            sql.ExecuteStatement($"INSERT INTO MobileAndroidInstalledApps (MobileId, AppId, Entered) VALUES ({id}, {appId}, NOW())")
            Dim repo = ctx.MobileDevices()

            ' Single holds because the client was made in this test and has exactly one device.
            Dim device = repo.GetAllByClientId(cl(0)).Single()
            Assert.Equal({id, 4, 2048}, {device.MobileId, device.CPUCoreCount, device.TotalMemory})
            Assert.Equal({"phone", "udid"}, {device.DeviceName, device.UDID})
            Assert.Equal(ManagedEnums.MobileOperatingSystem.Android, device.OS)
            Assert.Equal(ManagedEnums.MobileDeviceType.Tablet, device.DeviceType)
            Assert.Contains(repo.GetAll(), Function(d) d.MobileId = id)

            ' Moving the device to the other location and setting a contact shows which fields
            ' Update writes.
            device.LocationId = other(1)
            device.ContactId = 7
            Assert.Equal(1, repo.Update(device))
            ' Once the update is made, the old location lists nothing, so the move replaced the
            ' LocationId rather than adding a row.
            Assert.Empty(repo.GetAllByLocationId(cl(1)))
            Assert.Equal(7, repo.GetAllByLocationId(other(1)).Single().ContactId)
            ' For mobile devices, Create and Delete return -1 instead of an id or a row count.
            Assert.Equal(-1, repo.Create(device))
            Assert.Equal(-1, repo.Delete(device))

            ' The three operating systems give three different results. Android returns the linked
            ' app, iOS returns an empty list, and Windows7 returns Nothing.
            Dim app = repo.GetAllInventoryApps(id, ManagedEnums.MobileOperatingSystem.Android).Single()
            Assert.Equal({"Maps", "2.1"}, {app.AppName, app.AppVersion})
            Assert.Equal(appId, app.AppId)
            Assert.Empty(repo.GetAllInventoryApps(id, ManagedEnums.MobileOperatingSystem.iOS))
            Assert.Null(repo.GetAllInventoryApps(id, ManagedEnums.MobileOperatingSystem.Windows7))

            ' Preview values come back as text: OS gives the enum name, and PropertyStatus.Name
            ' turns the stored code 1 into "InUse".
            Assert.Equal("phone", repo.GetColumnPreviewData("DeviceName", id))
            Assert.Equal("Android", repo.GetColumnPreviewData("OS", id))
            Assert.Equal("InUse", repo.GetColumnPreviewData("PropertyStatus.Name", id))
            Dim catalog = repo.GetObjectModelLookupInformation(True)
            ' FieldAccess is a table-qualified column that can be dropped straight into a SELECT,
            ' as the helper above does.
            Assert.Equal("MobileDevices.OSType", catalog("MobileDevice.OS.Type").FieldAccess)
            Assert.Contains(catalog.Keys, Function(k) k.StartsWith("MobileDevice.Client."))
            Assert.Contains(catalog.Keys, Function(k) k.StartsWith("MobileDevice.Location."))
            AssertCatalogSqlRuns(catalog, "MobileDevice", "MobileDevices")
        End Sub

        <Fact>
        Public Sub NetworkDevices_ReadPreviewAndCatalog()
            Dim cl = NewClientAndLocation()
            Dim libId = sql.ExecuteInsertGetIdentifier("INSERT INTO DeviceLibrary (GUID, DeviceName) VALUES (UUID(), 'Edge router')")
            ' SNMPTree holds two comma-separated parts, and the second is the library id. The
            ' catalog's DeviceLibrary entry checked at the end resolves the device to "Edge
            ' router" through it. DeviceType 7 reads back as Router.
            Dim id = sql.ExecuteInsertGetIdentifier($"INSERT INTO NetworkDevices (Name, LocationId, DeviceType, ModelName, SNMPTree) VALUES ('gw', {cl(1)}, 7, 'RX', '99999,{libId}')")
            Dim fieldGuid = Guid.NewGuid().ToString()
            ' Form 5 marks an extra field for network devices; the column preview test uses 8 for
            ' mobile devices. The catalog keys the field by its LTGuid, and its text is built from
            ' Section and Name.
            sql.ExecuteStatement($"INSERT INTO ExtraField (LTGuid, Name, Section, Form) VALUES ('{fieldGuid}', 'Rack', 'Site', 5)")
            Dim repo = ctx.NetworkDevices()

            Dim device = repo.GetAll().Single(Function(d) d.DeviceId = id)
            Assert.Equal(ManagedEnums.NetworkDeviceType.Router, device.DeviceType)
            Assert.Equal("gw", repo.GetByDeviceId(id).Name)
            ' An unknown device id gives Nothing, not an exception.
            Assert.Null(repo.GetByDeviceId(-1))
            Assert.Equal(id, repo.GetAllByLocationId(cl(1)).Single().DeviceId)
            Assert.Equal("RX", repo.GetAllByClientId(cl(0)).Single().ModelName)
            ' Network devices are read-only through this repository: Create, Update and Delete all
            ' return -1.
            Assert.Equal(-1, repo.Create(device))
            Assert.Equal(-1, repo.Update(device))
            Assert.Equal(-1, repo.Delete(device))
            Assert.Equal("gw", repo.GetColumnPreviewData("Name", id))

            Dim catalog = repo.GetObjectModelLookupInformation(True)
            ' Example: Section "Site" and Name "Rack" give the text "NetworkDevice.Extra Data
            ' Field.Site.Rack" under the key "NetworkDevice.Edf.<guid>".
            Assert.Equal("NetworkDevice.Extra Data Field.Site.Rack", catalog("NetworkDevice.Edf." & fieldGuid).ObjectModelText)
            ' The SNMP branch of the catalog is present even though the device has no SNMP data.
            Assert.Contains("NetworkDevice.Snmp.SystemInfo.Uptime.Days", catalog.Keys)
            Assert.Contains(catalog.Keys, Function(k) k.StartsWith("NetworkDevice.Client."))
            AssertCatalogSqlRuns(catalog, "NetworkDevice", "NetworkDevices")
            Dim library = catalog("NetworkDevice.DeviceLibrary.Type")
            Dim joinOn = library.RelatedTable.Split("|"c)
            ' An inner JOIN returns a row only if the join condition matches the library row. The
            ' WHERE clause limits the result to this test's device.
            Dim found = sql.RetrieveDataSet($"SELECT {library.FieldAccess} FROM NetworkDevices JOIN {joinOn(0)} ON {joinOn(1)} WHERE DeviceId = {id}")
            Assert.Equal("Edge router", found.Tables(0).Rows.Cast(Of DataRow).Single()(0))
        End Sub

        <Fact>
        Public Sub RetiredAssets_CreateReadUpdateDelete()
            Dim cl = NewClientAndLocation()
            ' The computer id is derived from the fresh location id, so it changes on each run.
            ' Each test uses a different offset.
            Dim computerId = cl(1) + 500000
            Dim repo = ctx.RetiredAssets()
            Dim asset As New ManagedRetiredAsset With {.ClientId = cl(0), .LocationId = cl(1), .ComputerId = computerId,
                .Name = "old-pc", .AssetDate = #2019-03-04#, .RetiredDate = #2024-05-06#, .RetireComments = "eol"}

            ' Create returns the new id and also writes it back to asset.ID, which Update and
            ' Delete use later.
            Dim id = repo.Create(asset)
            Assert.True(id > 0)
            Assert.Equal(id, asset.ID)
            Assert.Equal("old-pc", repo.GetByComputerId(computerId).Name)
            Assert.Equal(id, repo.GetByClientId(cl(0)).Single().ID)
            Assert.Equal(#2024-05-06#, repo.GetByLocationId(cl(1)).Single().RetiredDate)
            Assert.Contains(repo.GetAll(), Function(a) a.ID = id)

            asset.Name = "renamed"
            Assert.Equal(1, repo.Update(asset))
            ' Only Name was changed, and RetireComments keeps its value through the update.
            Assert.Equal({"renamed", "eol"}, {repo.GetByComputerId(computerId).Name, repo.GetByComputerId(computerId).RetireComments})

            repo.Delete(asset)
            ' Once deleted, the lookup by computer id returns Nothing.
            Assert.Null(repo.GetByComputerId(computerId))
        End Sub

        <Fact>
        Public Sub RetiredAssets_DeleteRemovesEveryRowOfItsComputer()
            Dim cl = NewClientAndLocation()
            Dim computerId = cl(1) + 600000
            Dim repo = ctx.RetiredAssets()
            Dim first As New ManagedRetiredAsset With {.ClientId = cl(0), .LocationId = cl(1), .ComputerId = computerId, .Name = "first"}
            repo.Create(first)
            ' Two rows share one computer id. A third row uses the next id and must survive the
            ' delete.
            repo.Create(New ManagedRetiredAsset With {.ClientId = cl(0), .LocationId = cl(1), .ComputerId = computerId, .Name = "again"})
            Dim other As New ManagedRetiredAsset With {.ClientId = cl(0), .LocationId = cl(1), .ComputerId = computerId + 1, .Name = "other"}
            repo.Create(other)

            ' Delete is keyed on the computer id, not the row id. Deleting "first" removes both
            ' rows for that computer, so the count is 2.
            Assert.Equal(2, repo.Delete(first))
            Assert.Equal({other.ID}, repo.GetByClientId(cl(0)).Select(Function(a) a.ID))
        End Sub

        <Fact>
        Public Sub Tickets_AndTicketData_CreateReadUpdateDelete()
            Dim cl = NewClientAndLocation()
            Dim tickets = ctx.Tickets()
            Dim ticket As New ManagedTicket With {.ClientId = cl(0), .LocationId = cl(1), .Subject = "printer", .Priority = 2, .DueDate = #2025-01-02 10:30:00#}

            ' Create returns the new ticket id and stores it in ticket.TicketId, which the later
            ' Update and Delete rely on.
            Dim id = tickets.Create(ticket)
            Assert.Equal(id, ticket.TicketId)
            Dim stored = tickets.GetByTicketId(id)
            ' Text fields that were never set read back as empty strings, not Nothing.
            Assert.Equal({"printer", "", "", ""}, {stored.Subject, stored.CCEmail, stored.RequestorEmail, stored.GUID})
            ' The due date keeps its time of day through the write and read.
            Assert.Equal(#2025-01-02 10:30:00#, tickets.GetByClientId(cl(0)).Single().DueDate)
            Assert.Equal(id, tickets.GetByLocationId(cl(1)).Single().TicketId)
            Assert.Contains(tickets.GetAll(), Function(t) t.TicketId = id)
            ticket.Subject = "fixed"
            Assert.Equal(1, tickets.Update(ticket))
            Assert.Equal("fixed", tickets.GetByTicketId(id).Subject)

            Dim datas = ctx.TicketDatas()
            ' The ticket data row is linked to the ticket above through TicketId.
            Dim entry As New ManagedTicketData With {.TicketId = id, .DataType = 1, .Data = "note", .Attachment = "file",
                .UserId = 3, .TicketDataDate = #2025-01-03#}
            Dim dataId = datas.Create(entry)
            Assert.Equal(dataId, entry.TicketDataId)
            Dim read = datas.GetByTicketId(id).Single()
            ' Address was never set and reads back as "".
            Assert.Equal({"note", "file", ""}, {read.Data, read.Attachment, read.Address})
            Assert.Contains(datas.GetAll(), Function(d) d.TicketDataId = dataId)
            entry.Data = "changed"
            Assert.Equal(1, datas.Update(entry))
            Assert.Equal("changed", datas.GetByTicketId(id).Single().Data)
            Assert.Equal(1, datas.Delete(entry))
            Assert.Empty(datas.GetByTicketId(id))

            ' The ticket is deleted only after its data rows have been checked and removed.
            Assert.Equal(1, tickets.Delete(ticket))
            Assert.Null(tickets.GetByTicketId(id))
        End Sub

        <Fact>
        Public Sub TicketPrioritiesStatusesCategories_CreateReadUpdateDelete()
            ' These tables are not scoped to a client, so a GUID name is what lets Single pick out
            ' this test's row among any existing rows.
            Dim name = Guid.NewGuid().ToString()
            Dim priority As New ManagedTicketPriority With {.Name = name}
            Dim status As New ManagedTicketStatus With {.Name = name}
            Dim category As New ManagedTicketCategory With {.CategoryName = name}
            ' Each Create returns a positive id and sets Id on the object; the lookups below
            ' compare against that Id.
            Assert.True(ctx.TicketPriorities().Create(priority) > 0)
            Assert.True(ctx.TicketStatuses().Create(status) > 0)
            Assert.True(ctx.TicketCategories().Create(category) > 0)
            Assert.Equal(priority.Id, ctx.TicketPriorities().GetAll().Single(Function(p) p.Name = name).Id)
            Assert.Equal(status.Id, ctx.TicketStatuses().GetAll().Single(Function(s) s.Name = name).Id)
            Assert.Equal(category.Id, ctx.TicketCategories().GetAll().Single(Function(c) c.CategoryName = name).Id)

            ' Appending "2" lets the following asserts tell the updated name apart from the
            ' original.
            priority.Name &= "2" : status.Name &= "2" : category.CategoryName &= "2"
            Assert.Equal(1, ctx.TicketPriorities().Update(priority))
            Assert.Equal(1, ctx.TicketStatuses().Update(status))
            Assert.Equal(1, ctx.TicketCategories().Update(category))
            Assert.Contains(ctx.TicketPriorities().GetAll(), Function(p) p.Name = name & "2")
            Assert.Contains(ctx.TicketStatuses().GetAll(), Function(s) s.Name = name & "2")
            Assert.Contains(ctx.TicketCategories().GetAll(), Function(c) c.CategoryName = name & "2")

            Assert.Equal(1, ctx.TicketPriorities().Delete(priority))
            Assert.Equal(1, ctx.TicketStatuses().Delete(status))
            Assert.Equal(1, ctx.TicketCategories().Delete(category))
            Assert.DoesNotContain(ctx.TicketPriorities().GetAll(), Function(p) p.Id = priority.Id)
            Assert.DoesNotContain(ctx.TicketStatuses().GetAll(), Function(s) s.Id = status.Id)
            Assert.DoesNotContain(ctx.TicketCategories().GetAll(), Function(c) c.Id = category.Id)
        End Sub

        <Fact>
        Public Sub Monitors_CreateReadUpdateDelete()
            ' LocationId 4 is a plain value; no location row is created, because only the round
            ' trip of the value is checked.
            Dim internal As New ManagedInternalMonitor With {.Name = "disk", .LocationId = 4, .Where = "C:", .FailCount = 2}
            ' The returned id is the monitor's AgentId, which is how the read below finds it.
            Dim id = ctx.InternalMonitors().Create(internal)
            Dim read = ctx.InternalMonitors().GetAll().Single(Function(m) m.AgentId = id)
            Assert.Equal({"disk", "C:"}, {read.Name, read.Where})
            Assert.Equal(4, read.LocationId)
            internal.What = "free"
            Assert.Equal(1, ctx.InternalMonitors().Update(internal))
            Assert.Equal("free", ctx.InternalMonitors().GetAll().Single(Function(m) m.AgentId = id).What)
            Assert.Equal(1, ctx.InternalMonitors().Delete(internal))
            Assert.DoesNotContain(ctx.InternalMonitors().GetAll(), Function(m) m.AgentId = id)

            ' The group id is derived from the fresh monitor id, so GetGroupMonitors(...).Single
            ' sees only this test's remote monitor.
            Dim groupId = id + 700000
            Dim remote As New ManagedRemoteMonitor With {.GroupId = groupId, .Name = "ping", .Interval = 300}
            Dim remoteId = ctx.RemoteMonitors().Create(remote)
            Assert.Equal(300, ctx.RemoteMonitors().GetGroupMonitors(groupId).Single().Interval)
            Assert.Contains(ctx.RemoteMonitors().GetAll(), Function(m) m.AgentId = remoteId)
            remote.Interval = 60
            Assert.Equal(1, ctx.RemoteMonitors().Update(remote))
            Assert.Equal(60, ctx.RemoteMonitors().GetGroupMonitors(groupId).Single().Interval)
            Assert.Equal(1, ctx.RemoteMonitors().Delete(remote))
            ' After the delete, the group has no monitors left.
            Assert.Empty(ctx.RemoteMonitors().GetGroupMonitors(groupId))
        End Sub

    End Class

End Namespace
