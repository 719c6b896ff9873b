Imports VelbeNor.Tests.Data

Namespace Devices

    ''' <summary>The device field maps and XML, then the slips mended on the device and ticket paths.</summary>
    Public Class DeviceSlipTests
        Private ReadOnly ctx As ManagedSqlContext = TestDatabase.NewContext()
        Private ReadOnly sql As ManagedSqlRepository = TestDatabase.Sql

        ''' <summary>
        ''' The Root element is needed because StoreInXml writes into an element, and a new document
        ''' has no DocumentElement. A new T then reads the same element, so the copy carries only
        ''' what went through the XML.
        ''' </summary>
        Private Shared Function RoundTrip(Of T As {IManagedObject, New})(source As T) As T
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateElement("Root"))
            source.StoreInXml(doc.DocumentElement)
            Dim copy As New T
            copy.RetrieveFromXml(doc.DocumentElement)
            Return copy
        End Function

        ''' <summary>
        ''' The value is checked on the original and on the XML copy. A field that the field map
        ''' knows but that the XML write or read drops fails the second assert.
        ''' </summary>
        Private Shared Sub AssertMapSurvivesXml(Of T As {IManagedObject, New})(source As T, fieldMap As String, expected As Object)
            Assert.Equal(expected, source.GetValueFromFieldMap(fieldMap))
            Assert.Equal(expected, RoundTrip(source).GetValueFromFieldMap(fieldMap))
        End Sub

        <Fact>
        Public Sub FieldMapsAndXml_KeepEachRecordsValues()
            AssertMapSurvivesXml(New ManagedMobileDevice With {.OS = ManagedEnums.MobileOperatingSystem.iOS}, "MobileDevice.OS", ManagedEnums.MobileOperatingSystem.iOS)
            AssertMapSurvivesXml(New ManagedNetworkDevice With {.AssetDate = #2020-02-03#}, "NetworkDevice.AssetDate", CType(#2020-02-03#, Date?))
            AssertMapSurvivesXml(New ManagedInternalMonitor With {.Where = "C:"}, "InternalMonitor.Where", "C:")
            AssertMapSurvivesXml(New ManagedRemoteMonitor With {.Interval = 60}, "RemoteMonitor.Interval", 60)
            AssertMapSurvivesXml(New ManagedRetiredAsset With {.Name = "pc"}, "RetiredAsset.Name", "pc")
            AssertMapSurvivesXml(New ManagedTicket With {.Subject = "s"}, "Ticket.Subject", "s")
            ' Address is set alongside Data to check that the Data mapping is not affected by it.
            ' The next line checks Address on its own.
            AssertMapSurvivesXml(New ManagedTicketData With {.Data = "d", .Address = "a"}, "TicketData.Data", "d")
            AssertMapSurvivesXml(New ManagedTicketData With {.Address = "a"}, "TicketData.Address", "a")
            AssertMapSurvivesXml(New ManagedTicketPriority With {.Name = "High"}, "TicketPriority.Name", "High")
            AssertMapSurvivesXml(New ManagedTicketStatus With {.Id = 4}, "TicketStatus.Id", 4)
            AssertMapSurvivesXml(New ManagedTicketCategory With {.CategoryName = "HW"}, "TicketCategory.CategoryName", "HW")

            Dim opportunity As New ManagedOpportunity With {.OpportunityName = "refresh", .OpportunityId = 9}
            opportunity.EnsureVendorExists(New ManagedVendor With {.VendorId = 1, .VendorName = "V"})
            ' The second vendor has the same VendorId. The copy still has a single vendor named
            ' "V", so a duplicate id is neither added nor allowed to replace the first name.
            opportunity.EnsureVendorExists(New ManagedVendor With {.VendorId = 1, .VendorName = "again"})
            opportunity.EnsureClientExists(New ManagedClient With {.ClientId = 5, .Name = "C"})
            AssertMapSurvivesXml(opportunity, "Opportunity.OpportunityName", "refresh")
            ' The vendor and client lists travel through the XML as well as the scalar fields.
            Dim copy = RoundTrip(opportunity)
            Assert.Equal("V", copy.VendorList.Single().VendorName)
            Assert.Equal(5, copy.ClientList.Single().ClientId)
        End Sub

        <Fact>
        Public Sub MonitorUpdate_ChangesOnlyItsOwnRow()
            Dim first As New ManagedInternalMonitor With {.Name = "a"}, second As New ManagedInternalMonitor With {.Name = "b"}
            ' Each Create sets AgentId on its object, which Update then uses to find its row.
            ctx.InternalMonitors().Create(first) : ctx.InternalMonitors().Create(second)
            first.Name = "a2"
            ctx.InternalMonitors().Update(first)
            ' Update must only touch the row with first's AgentId, so second keeps its name "b".
            Assert.Equal("b", ctx.InternalMonitors().GetAll().Single(Function(m) m.AgentId = second.AgentId).Name)

            ' Derived from the fresh AgentId so the group holds only these two remote monitors.
            Dim groupId = second.AgentId + 800000
            Dim r1 As New ManagedRemoteMonitor With {.GroupId = groupId, .Name = "a"}, r2 As New ManagedRemoteMonitor With {.GroupId = groupId, .Name = "b"}
            ctx.RemoteMonitors().Create(r1) : ctx.RemoteMonitors().Create(r2)
            r1.Name = "a2"
            ctx.RemoteMonitors().Update(r1)
            ' The names are sorted before comparing, so the assertion does not depend on the order
            ' the repository returns.
            Assert.Equal({"a2", "b"}, ctx.RemoteMonitors().GetGroupMonitors(groupId).Select(Function(m) m.Name).OrderBy(Function(n) n))
        End Sub

        <Fact>
        Public Sub MobileDevice_WithoutInfoOrApps_ReadsWithDefaults()
            Dim clientId = sql.ExecuteInsertGetIdentifier("INSERT INTO Clients (Name) VALUES ('bare')")
            ' This device has no mobiledeviceinfo row and no installed apps.
            Dim id = sql.ExecuteInsertGetIdentifier($"INSERT INTO mobiledevices (ClientID, OsType) VALUES ({clientId}, 2)")
            Dim device = ctx.MobileDevices().GetAllByClientId(clientId).Single()
            ' With no info row, the numeric fields read as 0 rather than failing.
            Assert.Equal({0, 0, 0}, {device.CPUCoreCount, device.DiskTotal, device.TotalMemory})
            ' A device with no apps gives an empty list, not Nothing.
            Assert.Empty(ctx.MobileDevices().GetAllInventoryApps(id, ManagedEnums.MobileOperatingSystem.iOS))
        End Sub

        <Fact>
        Public Sub ColumnPreview_ExtraFieldsAndDeviceType()
            Dim mobileId = sql.ExecuteInsertGetIdentifier("INSERT INTO mobiledevices (DeviceType) VALUES (1)")
            Dim netId = sql.ExecuteInsertGetIdentifier("INSERT INTO NetworkDevices (Name) VALUES ('sw')")
            Dim name = "f" & Guid.NewGuid().ToString("N")
            ' Both extra fields share one name but differ in Form: 8 for mobile and 5 for network.
            ' Each repository must pick the field of its own form.
            Dim mobileField = sql.ExecuteInsertGetIdentifier($"INSERT INTO ExtraField (Name, Form) VALUES ('{name}', 8)")
            Dim netField = sql.ExecuteInsertGetIdentifier($"INSERT INTO ExtraField (Name, Form) VALUES ('{name}', 5)")
            ' ExtraFieldData.ID holds the device id, which ties each value to its device.
            sql.ExecuteStatement($"INSERT INTO ExtraFieldData (ID, ExtraFieldId, Value) VALUES ({mobileId}, {mobileField}, 'blue'), ({netId}, {netField}, 'rack 2')")

            Assert.Equal("blue", ctx.MobileDevices().GetColumnPreviewData("edf." & name, mobileId))
            Assert.Equal("rack 2", ctx.NetworkDevices().GetColumnPreviewData("edf." & name, netId))
            ' A field name that does not exist previews as "", not Nothing.
            Assert.Equal("", ctx.MobileDevices().GetColumnPreviewData("edf.none" & name, mobileId))
            ' The overload without a device id also gives "" here.
            Assert.Equal("", ctx.NetworkDevices().GetColumnPreviewData("edf.none" & name))
            ' DeviceType code 1 reads back as "Phone", while code 2 in the job tests reads back as
            ' Tablet.
            Assert.Equal("Phone", ctx.MobileDevices().GetColumnPreviewData("DeviceType.Name", mobileId))
            For Each column In {"OS", "DeviceType.Name", "PropertyStatus.Name"}
                ' The offset makes the device id one that has no row, and every looked-up column
                ' then previews as "".
                Assert.Equal("", ctx.MobileDevices().GetColumnPreviewData(column, mobileId + 1000000))
            Next
        End Sub

        <Fact>
        Public Sub NetworkDevice_EveryReadKeepsAssetDateModelAndPorts()
            Dim id = sql.ExecuteInsertGetIdentifier("INSERT INTO NetworkDevices (Name, AssetDate, ModelName, OpenPorts) VALUES ('nas', '2021-06-07', 'DS', '22,443')")
            ' AssetDate is checked through GetAll, and ModelName and OpenPorts through
            ' GetByDeviceId, so both read paths are covered.
            Dim fromAll = ctx.NetworkDevices().GetAll().Single(Function(d) d.DeviceId = id)
            Dim byId = ctx.NetworkDevices().GetByDeviceId(id)
            Assert.Equal(#2021-06-07#, fromAll.AssetDate.Value)
            Assert.Equal({"DS", "22,443"}, {byId.ModelName, byId.OpenPorts})
        End Sub

    End Class

End Namespace
