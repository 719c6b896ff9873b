Imports System.Numerics

Namespace Data

    ''' <summary>The core repositories, each through ManagedSqlContext as a caller starts it.</summary>
    <Collection("Database")>
    Public Class CoreRepositoryTests

        Private ReadOnly ctx As ManagedSqlContext = TestDatabase.NewContext()

        ''' <summary>
        ''' The "N" format writes the GUID as 32 hex digits with no hyphens; the first 12 are kept,
        ''' so "Acme" becomes a 16-character name that differs from run to run in the shared
        ''' database.
        ''' </summary>
        Private Shared Function Unique(prefix As String) As String
            Return prefix & Guid.NewGuid.ToString("N").Substring(0, 12)
        End Function

        <Fact>
        Public Sub Clients_CrudFieldMapAndXml()
            Dim client As New ManagedClient With {.Name = Unique("Acme"), .City = "Oslo", .SupportMins = 30}
            Dim id = ctx.Clients.Create(client)
            ' Create also writes the new id back into the object passed in.
            Assert.Equal(id, client.ClientId)
            Dim read = ctx.Clients.GetByClientId(id)
            Assert.Equal("Oslo", read.GetValueFromFieldMap("Client.City"))
            read.City = "Bergen"
            ' Update returns the affected row count, 1 here.
            Assert.Equal(1, ctx.Clients.Update(read))
            ' SupportMins was not touched, so it must survive the City update.
            Assert.Contains(ctx.Clients.GetAll(), Function(c) c.ClientId = id AndAlso c.City = "Bergen" AndAlso c.SupportMins = 30)

            Dim doc As New Xml.XmlDocument
            Dim root = doc.AppendChild(doc.CreateElement("Client"))
            read.StoreInXml(root)
            Dim copy As New ManagedClient
            copy.RetrieveFromXml(root)
            Assert.Equal(read.Name, copy.Name)
            ' The XML copy carries the id as well as the data fields.
            Assert.Equal(id, copy.ClientId)

            Assert.Equal(1, ctx.Clients.Delete(read))
            ' After Delete, the lookup gives Nothing rather than throwing.
            Assert.Null(ctx.Clients.GetByClientId(id))
        End Sub

        <Fact>
        Public Sub Locations_CrudAndByClient()
            Dim clientId = ctx.Clients.Create(New ManagedClient With {.Name = Unique("LocClient")})
            Dim other As New ManagedLocation With {.Name = "other"}
            ' A second location is created first, so the test can show that Update changes only
            ' its own row.
            ctx.Locations.Create(other)
            Dim loc As New ManagedLocation With {.ClientId = clientId, .Name = "Main office", .City = "Oslo"}
            ctx.Locations.Create(loc)
            Dim read = ctx.Locations.GetLocationById(loc.LocationId)
            Assert.Equal("Main office", read.Name)
            read.City = "Bergen"
            Assert.Equal(1, ctx.Locations.Update(read))
            Assert.Equal("other", ctx.Locations.GetLocationById(other.LocationId).Name)
            Dim byClient = ctx.Locations.GetAllClientLocations(clientId)
            ' Only loc belongs to clientId; other keeps the default ClientId.
            Assert.Equal("Bergen", Assert.Single(byClient).City)
            Assert.Contains(ctx.Locations.GetAll(), Function(l) l.LocationId = loc.LocationId)
            Assert.Equal(1, ctx.Locations.Delete(read))
            Assert.Null(ctx.Locations.GetLocationById(loc.LocationId))
        End Sub

        ''' <summary>
        ''' Friend and Shared, so other test classes in the assembly can build a contact with a
        ''' unique last name.
        ''' </summary>
        Friend Shared Function NewContact(clientId As Integer, locationId As Integer) As ManagedContact
            Return New ManagedContact With {.ClientId = clientId, .LocationId = locationId, .FirstName = "Ada", .LastName = Unique("L")}
        End Function

        <Fact>
        Public Sub Contacts_CrudByClientLocationAndExtraFields()
            Dim clientId = ctx.Clients.Create(New ManagedClient With {.Name = Unique("ConClient")})
            Dim locId = ctx.Locations.Create(New ManagedLocation With {.ClientId = clientId, .Name = "L"})
            Dim contact = NewContact(clientId, locId)
            Dim id = ctx.Contacts.Create(contact)
            Dim read = ctx.Contacts.GetByContactId(id)
            ' Address1 and Email were never set, and they read back as empty strings, not Nothing.
            Assert.Equal({contact.LastName, "", ""}, {read.LastName, read.Address1, read.Email})
            Assert.Equal(id, Assert.Single(ctx.Contacts.GetByClientId(clientId)).ContactId)
            Assert.Equal(id, Assert.Single(ctx.Contacts.GetByLocationId(locId)).ContactId)
            contact.City = "Oslo"
            ' Update is given the object passed to Create, which relies on Create having set its
            ' ContactId.
            Assert.Equal(1, ctx.Contacts.Update(contact))
            Assert.Contains(ctx.Contacts.GetAll(), Function(c) c.ContactId = id AndAlso c.City = "Oslo")

            Dim fieldId = TestDatabase.Sql.ExecuteInsertGetIdentifier($"INSERT INTO ExtraField (LTGuid, Name, Form) VALUES ('{Guid.NewGuid}', 'Shoe size', 13)")
            ' Stores one value under ID 0 and one under the contact's own id, both for the same
            ' field.
            TestDatabase.Sql.ExecuteStatement($"INSERT INTO ExtraFieldData (ID, ExtraFieldId, Value) VALUES (0, {fieldId}, '40'), ({id}, {fieldId}, '44')")
            ' The contact's own value, 44, wins over the ID 0 value.
            Assert.Equal("44", ctx.Contacts.GetExtraFieldData(id).Single(Function(f) f.ExtraFieldId = fieldId).ExtraFieldValue)
            ' An id with no row of its own gets the ID 0 value, 40.
            Assert.Equal("40", ctx.Contacts.GetExtraFieldData(id + 1000000).Single(Function(f) f.ExtraFieldId = fieldId).ExtraFieldValue)

            Assert.Equal(1, ctx.Contacts.Delete(contact))
            Assert.Null(ctx.Contacts.GetByContactId(id))
        End Sub

        <Fact>
        Public Sub VendorsProductsPossibilitiesAndOpportunities()
            Dim vendor As New ManagedVendor With {.VendorName = "Vendor", .VendorUrl = "http://localhost", .VendorWeight = 3, .VendorGuid = Guid.NewGuid.ToString}
            Dim vendorId = ctx.Vendors.Create(vendor)
            Assert.Equal(3, ctx.Vendors.GetByVendorId(vendorId).VendorWeight)
            Assert.Equal(vendorId, ctx.Vendors.GetByVendorGuid(vendor.VendorGuid).VendorId)
            vendor.VendorName = "Renamed"
            ctx.Vendors.Update(vendor)
            Assert.Contains(ctx.Vendors.GetAll(), Function(v) v.VendorId = vendorId AndAlso v.VendorName = "Renamed")

            ' Price 49.5 is exact in binary; the SKU is unique per run because it is combined with
            ' the vendor in the lookup below.
            Dim product As New ManagedProduct With {.VendorId = vendorId, .LastUpdate = #2024-05-01#, .ProductName = "Disk",
                .ProductDescription = "1 TB", .Price = 49.5, .ProductSku = Unique("SKU"), .ProductType = 2}
            Dim productId = ctx.Products.Create(product)
            Assert.Equal(49.5, ctx.Products.GetByProductId(productId).Price)
            Assert.Equal(productId, ctx.Products.GetBySkuAndVendorId(product.ProductSku, vendorId).ProductId)
            Assert.Equal(productId, Assert.Single(ctx.Products.GetProductsInListOfIds({productId})).ProductId)

            ' TargetType 1 with TargetId set to the product is the same pair GetAllForTarget is
            ' queried with below.
            Dim possibility As New ManagedPossibility With {.TargetType = 1, .TargetId = productId, .LastUpdate = #2024-05-02#, .ProductId = productId,
                .Importance = 1, .Quantity = 2, .PossibilityName = "Upgrade", .PossibilityText = "", .LastQuoteId = 0,
                .LastQuoteDate = #2024-05-03#, .LastQuotePrice = 0, .LastQuoteQuantity = 0}
            Dim possibilityId = ctx.Possibilities.Create(possibility)
            Assert.Equal(possibilityId, Assert.Single(ctx.Possibilities.GetByProductId(productId)).PossibilityId)
            Assert.Equal("Upgrade", ctx.Possibilities.GetByPossibilityId(possibilityId).PossibilityName)
            Assert.Single(ctx.Possibilities.GetAllForTarget(1, productId))

            Dim opportunity As New ManagedOpportunity With {.OpportunityName = "Refresh"}
            opportunity.ProductList.Add(product)
            opportunity.PossibilityList.Add(possibility)
            ' The opportunity is created with one product and one possibility attached.
            Dim opportunityId = ctx.Opportunities.Create(opportunity)
            Dim read = ctx.Opportunities.GetByOpportunityId(opportunityId)
            Assert.Equal(opportunityId, read.OpportunityId)
            Assert.Equal("Refresh", read.OpportunityName)
            ' Reading it back restores the attached product list.
            Assert.Equal("Disk", Assert.Single(read.ProductList).ProductName)
            Assert.Null(ctx.Opportunities.GetByOpportunityId(opportunityId + 1000000))
            ' Create also writes exactly one PluginCalls row whose Param1 is the new opportunity
            ' id, with the type value compared as given.
            Assert.Equal("1", TestDatabase.Sql.RetrieveDataSet($"SELECT COUNT(*) FROM PluginCalls WHERE PluginType=-655361 AND Param1={opportunityId}").Tables(0).Rows(0)(0).ToString)

            ' Deletes run in the reverse order of the references set up above: possibility, then
            ' product, then vendor; each reports one row.
            Assert.Equal(1, ctx.Possibilities.Delete(possibility))
            Assert.Equal(1, ctx.Products.Delete(product))
            Assert.Equal(1, ctx.Vendors.Delete(vendor))
            Assert.Null(ctx.Vendors.GetByVendorId(vendorId))
        End Sub

        <Fact>
        Public Sub GroupsUsersUserClassesAndPermissions()
            Dim otherGroup As New ManagedGroup With {.Name = "other"}
            ' An untouched group, used to show that Update changes only its target.
            ctx.Groups.Create(otherGroup)
            Dim group As New ManagedGroup With {.Name = "Servers", .FullName = "Servers", .Priority = 5}
            ctx.Groups.Create(group)
            Assert.Equal(5, ctx.Groups.GetGroupById(group.GroupId).Priority)
            group.Name = "Renamed"
            Assert.Equal(1, ctx.Groups.Update(group))
            Assert.Equal("other", ctx.Groups.GetGroupById(otherGroup.GroupId).Name)
            Assert.Contains(ctx.Groups.GetAll(), Function(g) g.GroupId = group.GroupId AndAlso g.Name = "Renamed")

            ' 2^64 + 5 is 18446744073709551621, which is more than UInt64 can hold, so the
            ' permission has to round-trip as a BigInteger.
            Dim userClass As New ManagedUserClass With {.UserClassName = "Techs", .UserClassPermission = BigInteger.Pow(2, 64) + 5}
            userClass.UserClassID = ctx.UserClasses.Create(userClass)
            Assert.Equal(userClass.UserClassPermission, ctx.UserClasses.GetUserClass(userClass.UserClassID).UserClassPermission)

            Dim user As New ManagedUser With {.Name = Unique("user"), .Email = "u@example.com", .UserClasses = New List(Of Integer) From {userClass.UserClassID},
                .Groups = New List(Of Integer) From {group.GroupId}, .Manager = True, .LastDate = #2020-01-01#}
            user.UserID = ctx.Users.Create(user)
            Dim otherUser As New ManagedUser With {.Name = Unique("other")}
            ' A second user, used to show that Update changes only its target.
            otherUser.UserID = ctx.Users.Create(otherUser)
            user.Email = "v@example.com"
            Assert.Equal(1, ctx.Users.Update(user))
            Assert.Equal(otherUser.Name, ctx.Users.GetUser(otherUser.UserID).Name)
            Assert.Equal(user.UserID, ctx.Users.GetUser(user.Name).UserID)
            Assert.True(ctx.Users.GetUser(user.UserID).Manager)
            ' Group membership comes back as an ordered array.
            Assert.Equal({group.GroupId}, ctx.Users.GetUser(user.UserID).Groups)

            userClass.UserClassName = "Technicians"
            ctx.UserClasses.Update(userClass)
            ' Renaming a class the user belongs to moves that user's LastDate past 2020-01-01.
            Assert.True(ctx.Users.GetUser(user.UserID).LastDate > #2020-01-01#)
            Assert.Contains(ctx.UserClasses.GetAll(), Function(c) c.UserClassID = userClass.UserClassID AndAlso c.UserClassName = "Technicians")
            ctx.UserClasses.Delete(userClass)
            ' After its class is deleted, the user's class list is a single 0, not empty.
            Assert.Equal({0}, ctx.Users.GetUser(user.UserID).UserClasses)

            Dim clientId = ctx.Clients.Create(New ManagedClient With {.Name = Unique("PermSource")})
            ' Adds permission row MAX+1 (or 1 when the table is empty, through IFNULL) with class
            ' 7 and value 99.
            TestDatabase.Sql.ExecuteStatement("INSERT INTO Permissions (PermID, ClassID, Permission) SELECT IFNULL(MAX(PermID),0)+1, 7, 99 FROM Permissions")
            Dim sourcePerm = CInt(TestDatabase.Sql.RetrieveDataSet("SELECT MAX(PermID) FROM Permissions").Tables(0).Rows(0)(0))
            ' Points the client at that row and names the client in ImportedClientPermissionID;
            ' REPLACE overwrites any earlier value of that property.
            TestDatabase.Sql.ExecuteStatement($"UPDATE Clients SET Permissions={sourcePerm} WHERE ClientID={clientId}; REPLACE INTO Properties (Name, Value) VALUES ('ImportedClientPermissionID', '{clientId}')")
            Dim newPerm = ctx.Permissions.Create()
            ' Create copies the imported client's permission into the next id, so a source PermID
            ' of 11 gives 12, carrying value 99.
            Assert.Equal(sourcePerm + 1, newPerm)
            Dim copied = Assert.Single(ctx.Permissions.GetAll(), Function(p) p.PermID = newPerm)
            Assert.Equal(99L, copied.Permission)
            ctx.Permissions.Delete(copied)
            Assert.DoesNotContain(ctx.Permissions.GetAll(), Function(p) p.PermID = newPerm)
            ' Removes the property so that later Permissions.Create calls stop copying from this
            ' client.
            TestDatabase.Sql.ExecuteStatement("DELETE FROM Properties WHERE Name='ImportedClientPermissionID'")

            Assert.Equal(1, ctx.Users.Delete(user))
            Assert.Equal(1, ctx.Groups.Delete(group))
            Assert.Null(ctx.Groups.GetGroupById(group.GroupId))
        End Sub

        <Fact>
        Public Sub AlertTemplates_Crud()
            Dim template As New ManagedAlertTemplate With {.Name = Unique("Default"), .Comment = "mail on failure"}
            Dim id = ctx.AlertTemplates.Create(template)
            ' Create writes the new id into AlertActionID.
            Assert.Equal(id, template.AlertActionID)
            Assert.Equal("mail on failure", ctx.AlertTemplates.GetByAlertActionId(id).Comment)
            template.Comment = "page on failure"
            Assert.Equal(1, ctx.AlertTemplates.Update(template))
            Assert.Contains(ctx.AlertTemplates.GetAll(), Function(t) t.AlertActionID = id AndAlso t.Comment = "page on failure")
            Assert.Equal(1, ctx.AlertTemplates.Delete(template))
            Assert.Null(ctx.AlertTemplates.GetByAlertActionId(id))
        End Sub

        ''' <summary>
        ''' Stores into a fresh Root element and reads into a new T built by its parameterless
        ''' constructor, which the New constraint requires.
        ''' </summary>
        Private Shared Function XmlCopy(Of T As {IManagedObject, New})(source As T) As T
            Dim doc As New Xml.XmlDocument
            Dim root = doc.AppendChild(doc.CreateElement("Root"))
            source.StoreInXml(root)
            Dim copy As New T
            copy.RetrieveFromXml(root)
            Return copy
        End Function

        <Fact>
        Public Sub CoreRecords_XmlRoundTrip()
            Dim c = XmlCopy(New ManagedContact With {.ContactId = 4, .ClientId = 2, .LocationId = 3, .FirstName = "Ada", .LastName = "Lovelace", .Email = "a@b.c", .ContactFlags = 8})
            ' Object arrays compare element by element as boxed values, so each field must come
            ' back with its declared type.
            Assert.Equal(New Object() {4, 2, 3, "Ada", "Lovelace", "a@b.c", 8}, {c.ContactId, c.ClientId, c.LocationId, c.FirstName, c.LastName, c.Email, c.ContactFlags})
            Dim l = XmlCopy(New ManagedLocation With {.LocationId = 5, .ClientId = 2, .Name = "Main", .City = "Oslo"})
            Assert.Equal(New Object() {5, 2, "Main", "Oslo"}, {l.LocationId, l.ClientId, l.Name, l.City})
            Dim g = XmlCopy(New ManagedGroup With {.GroupId = 6, .ParentId = 1, .Name = "Servers", .FullName = "All.Servers", .Priority = 5})
            Assert.Equal(New Object() {6, 1, "Servers", "All.Servers", 5}, {g.GroupId, g.ParentId, g.Name, g.FullName, g.Priority})
            ' LastDate includes a time of day, so seconds must survive the trip; the group ids
            ' must keep their 3, 9 order.
            Dim u = XmlCopy(New ManagedUser With {.UserID = 7, .Name = "tech", .Manager = True, .LastDate = #2020-12-31 13:02:03#,
                .Groups = New List(Of Integer) From {3, 9}, .UserClasses = New List(Of Integer) From {2}})
            Assert.Equal(New Object() {7, "tech", True, #2020-12-31 13:02:03#}, {u.UserID, u.Name, u.Manager, u.LastDate})
            Assert.Equal({3, 9}, u.Groups)
            Assert.Equal({2}, u.UserClasses)
            Dim uc = XmlCopy(New ManagedUserClass With {.UserClassID = 8, .UserClassName = "Techs", .UserClassPermission = BigInteger.Pow(2, 64) + 5})
            Assert.Equal(New Object() {8, "Techs", BigInteger.Pow(2, 64) + 5}, {uc.UserClassID, uc.UserClassName, uc.UserClassPermission})
            ' 1L << 40 is 1099511627776, beyond the Int32 range, so Permission must round-trip as
            ' a Long.
            Dim p = XmlCopy(New ManagedPermission With {.ClassID = 2, .PermID = 11, .Permission = 1L << 40})
            Assert.Equal(New Object() {2, 11, 1L << 40}, {p.ClassID, p.PermID, p.Permission})
            Dim a = XmlCopy(New ManagedAlertTemplate With {.AlertActionID = 12, .Name = "Default", .Comment = "mail"})
            Assert.Equal(New Object() {12, "Default", "mail"}, {a.AlertActionID, a.Name, a.Comment})
        End Sub

        ''' <summary>
        ''' Column maps the Name column onto Title; Score and Weight are nullable so that an SQL
        ''' NULL becomes Nothing.
        ''' </summary>
        Public Class NamedRow
            <Column(ColumnName:="Name")> Public Property Title As String
            <Column> Public Property Score As Integer?
            <Column> Public Property Weight As Integer?
        End Class

        <Fact>
        Public Sub GetObjectsFromSqlAndGetDataSet()
            Dim name = Unique("Mapped")
            ctx.Clients.Create(New ManagedClient With {.Name = name, .Score = 7})
            ' ClientID is selected without a matching property, and Weight is always NULL.
            Dim sql = $"SELECT Name, Score, NULL AS Weight, ClientID FROM Clients WHERE Name='{name}'"
            ' The unmatched ClientID column is ignored rather than raising an error.
            Dim row = Assert.Single(ctx.GetObjectsFromSQL(Of NamedRow)(sql))
            Assert.Equal(name, row.Title)
            Assert.Equal(7, row.Score)
            Assert.Null(row.Weight)
            ' No rows gives an empty sequence.
            Assert.Empty(ctx.GetObjectsFromSQL(Of NamedRow)(sql & " AND 1=0"))
            ' GetDataSet returns the raw rows under their column names.
            Assert.Equal(name, ctx.GetDataSet(sql).Tables(0).Rows(0)("Name"))
        End Sub

    End Class

End Namespace
