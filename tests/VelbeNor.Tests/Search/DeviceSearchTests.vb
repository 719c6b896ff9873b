Imports Op = VelbeNor.EvvaLinObjectModelInformation.DataTypeComparersEnum

Namespace Search

    ''' <summary>
    ''' These searches cover network and mobile devices, where clauses reach through the device's
    ''' location or client rather than the device row itself.
    ''' </summary>
    Public Class DeviceSearchTests

        <Fact>
        Public Sub NetworkDevice_SearchReturnsTheRowsItDescribes()
            ' D1: router at location 1 (EDF "dc"), asset date 2019. D2: printer at location 2, whose
            ' password is titled "snmp", asset date 2023.
            Dim marker = Guid.NewGuid().ToString("N")
            Dim edf = Guid.NewGuid().ToString()
            Dim l1 = Insert("locations", "Name", marker)
            Dim l2 = Insert("locations", "Name", marker)
            ' The location-form field value "dc" is stored for l1 only, so the Location.Edf clause
            ' below can hold only for d1.
            Insert("ExtraFieldData", "ID", l1, "ExtraFieldId", Insert("ExtraField", "LTGuid", edf, "Name", "Role", "Form", 2), "Value", "dc")
            ' The password belongs to location l2, not to any device.
            Insert("Passwords", "LocationId", l2, "Title", "snmp")
            Dim d1 = Insert("NetworkDevices", "Name", marker, "LocationId", l1, "DeviceType", 7, "AssetDate", "2019-01-01")
            Dim d2 = Insert("NetworkDevices", "Name", marker, "LocationId", l2, "DeviceType", 2, "AssetDate", "2023-01-01")
            Dim target = Enums.AbstractSearchTargets.NetworkDevice

            Dim s = NewSearch("NetworkDevice.General.Name", marker)
            ' The AnyMeets collection is the password list of the device's location. d2 matches
            ' through l2's "snmp" password, although no password row refers to a device.
            s.RootNode.AddAnyMeetsNodeNode("Location.Passwords").AddEvvaLinObjectComparisonNode("NetworkDevice.Location.Passwords.Title", Op.Equals, "snmp")
            Assert.Equal({d2}, Run(target, s))

            s = NewSearch("NetworkDevice.General.Name", marker)
            s.RootNode.AddEvvaLinObjectComparisonNode("NetworkDevice.Asset.StartDate", Op.LessThan, "2020-01-01")
            ' All three clauses sit under the And root. d2 already fails the date clause (2023 is
            ' not before 2020), so d1 is the only candidate, and it must meet the "Router" type
            ' and the "dc" location value as well.
            s.RootNode.AddEvvaLinObjectComparisonNode("NetworkDevice.General.Type", Op.Equals, "Router")
            s.RootNode.AddEvvaLinObjectComparisonNode("NetworkDevice.Location.Edf." & edf, Op.Equals, "dc")
            Assert.Equal({d1}, Run(target, s))
        End Sub

        <Fact>
        Public Sub MobileDevice_SearchReturnsTheRowsItDescribes()
            ' M1: OS 9.3.5, lost, client EDF "yes" (a Boolean). M2: OS 10.1, in use.
            Dim marker = Guid.NewGuid().ToString("N")
            Dim edf = Guid.NewGuid().ToString()
            Dim c = Insert("Clients", "Name", marker)
            ' The Boolean field lives on the client form, and c stores "1" in it.
            Insert("ExtraFieldData", "ID", c, "ExtraFieldId", Insert("ExtraField", "LTGuid", edf, "Name", "Byod", "FType", 1, "Form", 3), "Value", "1")
            Dim m1 = Insert("mobiledevices", "ClientID", c, "PropertyStatus", 2)
            ' m2 has no client, so the client field clause below cannot hold for it.
            Dim m2 = Insert("mobiledevices", "PropertyStatus", 1)
            ' The name and OS version live in the info table keyed by MobileID, so the marker
            ' search reaches devices through these rows.
            Insert("mobiledeviceinfo", "MobileID", m1, "DeviceName", marker, "OsVersion", "9.3.5")
            Insert("mobiledeviceinfo", "MobileID", m2, "DeviceName", marker, "OsVersion", "10.1")
            Dim target = Enums.AbstractSearchTargets.MobileDevice

            Dim s = NewSearch("MobileDevice.General.Name", marker)
            ' As versions, 9.3.5 is below 10.0 and 10.1 is not, which gives m1.
            s.RootNode.AddEvvaLinObjectComparisonNode("MobileDevice.OS.Version.Full", Op.LessThan, "10.0")
            Assert.Equal({m1}, Run(target, s))

            s = NewSearch("MobileDevice.General.Name", marker)
            Dim either = s.RootNode.AddOrNode()
            either.AddEvvaLinObjectComparisonNode("MobileDevice.Client.Edf." & edf, Op.IsTrue, "")
            ' This is a comparison node with an EvvaLinComparer operator. DataKey "0" is the
            ' compared status and "Not In Use" is its display text. m1 (status 2) and m2 (status
            ' 1) both differ from 0, so the Or returns both.
            either.AddComparisonNode("MobileDevice.EvvaLin.PropertyStatus", "MobileDevice.EvvaLin.PropertyStatus", EvvaLinComparer.Comparers.NotEquals, "Not In Use", "0")
            Assert.Equal({m1, m2}, Run(target, s))
            ' Run builds fresh SQL each time, so editing the tree after a run takes effect. Only
            ' the client field clause is left, and only m1 meets it.
            either.ChildrenNodes.RemoveAt(1)
            Assert.Equal({m1}, Run(target, s))
        End Sub

    End Class

End Namespace
