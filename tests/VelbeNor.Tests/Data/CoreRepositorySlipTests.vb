Namespace Data

    ''' <summary>Slips on the core repositories' paths, each mended in place.</summary>
    <Collection("Database")>
    Public Class CoreRepositorySlipTests

        ''' <summary>
        ''' xUnit builds a new instance for each test, so each test gets its own context; the
        ''' Database collection keeps these tests from running in parallel with others in it.
        ''' </summary>
        Private ReadOnly ctx As ManagedSqlContext = TestDatabase.NewContext()

        <Fact>
        Public Sub Client_KeepsItsPermissionsThroughLoadAndSave()
            Dim id = ctx.Clients.Create(New ManagedClient With {.Name = "perm"})
            ' Permissions is set by raw SQL so that the load path, not Create, supplies the value.
            TestDatabase.Sql.ExecuteStatement($"UPDATE Clients SET Permissions=42 WHERE ClientID={id}")
            Assert.Equal(42, ctx.Clients.GetAll().Single(Function(c) c.ClientId = id).Permissions)
            ' Saves an object re-read from the database; its loaded Permissions must be written
            ' back unchanged.
            ctx.Clients.Update(ctx.Clients.GetByClientId(id))
            ' ToString lets the check ignore the column's numeric type.
            Assert.Equal("42", TestDatabase.Sql.RetrieveDataSet($"SELECT Permissions FROM Clients WHERE ClientID={id}").Tables(0).Rows(0)(0).ToString)
        End Sub

        <Fact>
        Public Sub Location_FieldMapsUnderLocation()
            ' A location resolves paths under "Location." with no context passed.
            Assert.Equal("HQ", New ManagedLocation With {.Name = "HQ"}.GetValueFromFieldMap("Location.Name"))
        End Sub

        <Fact>
        Public Sub ClientCreate_WorksOnAnEmptyPermissionsTable()
            ' Empties the shared Permissions table; this is why the class runs in a serial
            ' collection.
            TestDatabase.Sql.ExecuteStatement("DELETE FROM Permissions")
            Assert.True(ctx.Clients.Create(New ManagedClient With {.Name = "first"}) > 0)
            ' On the empty table, Permissions.Create returns 0.
            Assert.Equal(0, ctx.Permissions.Create())
        End Sub

        <Fact>
        Public Sub UserClassUpdate_StampsOnlyItsOwnUsers()
            Dim userClass As New ManagedUserClass With {.UserClassName = "c"}
            userClass.UserClassID = ctx.UserClasses.Create(userClass)
            Dim other As New ManagedUser With {.Name = Guid.NewGuid.ToString, .LastDate = #2020-01-01#,
                .UserClasses = New List(Of Integer) From {userClass.UserClassID * 10 + 1}}
            other.UserID = ctx.Users.Create(other)
            ' Updating the class must leave the LastDate of users outside it alone; a member's
            ' date does move, as the other repository tests show.
            ctx.UserClasses.Update(userClass)
            Assert.Equal(#2020-01-01#, ctx.Users.GetUser(other.UserID).LastDate)
        End Sub

        <Fact>
        Public Sub Lookups_ForMissingOrEmptyGiveNothing()
            ' Ids and names that do not exist, and an empty id list, all give Nothing or an empty
            ' result rather than an error.
            Assert.Null(ctx.Users.GetUser(-1))
            Assert.Null(ctx.Users.GetUser("no such user " & Guid.NewGuid.ToString))
            Assert.Null(ctx.UserClasses.GetUserClass(-1))
            Assert.Empty(ctx.Products.GetProductsInListOfIds(New Integer() {}))
            Dim vendor As New ManagedVendor With {.VendorName = "no weight"}
            ' VendorWeight is nullable; a vendor created without one reads back Nothing, not 0.
            Assert.Null(ctx.Vendors.GetByVendorId(ctx.Vendors.Create(vendor)).VendorWeight)
        End Sub

        <Fact>
        Public Sub Possibility_QuoteFieldsSurviveXml()
            ' The quote fields get values that differ from the defaults, so a lost field shows up.
            Dim p As New ManagedPossibility With {.LastUpdate = #2024-05-02#, .LastQuoteDate = #2024-05-03#, .LastQuotePrice = 12.5, .LastQuoteQuantity = 4}
            Dim doc As New Xml.XmlDocument
            Dim root = doc.AppendChild(doc.CreateElement("Possibility"))
            ' Stores into a fresh root element and reads that same element into a new object.
            p.StoreInXml(root)
            Dim copy As New ManagedPossibility
            copy.RetrieveFromXml(root)
            Assert.Equal(p.LastUpdate, copy.LastUpdate)
            Assert.Equal(p.LastQuoteDate, copy.LastQuoteDate)
            ' 12.5 is exact in binary, so an equality check is sound.
            Assert.Equal(12.5, copy.LastQuotePrice)
            Assert.Equal(4, copy.LastQuoteQuantity)
        End Sub

    End Class

End Namespace
