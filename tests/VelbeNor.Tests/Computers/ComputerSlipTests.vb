Imports VelbeNor.Tests.Data

Namespace Computers

    ''' <summary>The slips on the computer paths; each test fails without its mend.</summary>
    Public Class ComputerSlipTests

        ''' <summary>
        ''' Shared by every test in the class; the tests use it to write columns that the repository
        ''' calls do not set, and to read raw stored values back.
        ''' </summary>
        Private Shared ReadOnly Sql As IManagedSqlRepository = TestDatabase.Sql

        <Fact>
        Public Sub ComputerRow_KeepsDnsInfoAndReadsAssetTag()
            Dim ctx = TestDatabase.NewContext()
            Dim c = ComputerJobTests.NewComputer(ctx)
            ' The two search servers are given in a set order, because the read-back compares them
            ' as an ordered array.
            c.Dns = {New ManagedComputerDns With {.Hostname = "host", .Suffix = "corp", .SearchServerOrder = New List(Of String) From {"10.0.0.1", "10.0.0.2"}}}
            ctx.Computers().Update(c)
            ' AssetTag is written only by raw SQL after Update, so the assertion below shows that
            ' the read path loads that column by itself.
            Sql.ExecuteStatement($"UPDATE Computers SET AssetTag = 'TAG-1' WHERE ComputerID = {c.ComputerId}")

            ' Reads a new object through the repository instead of reusing c, so every assertion
            ' sees what was stored.
            Dim read = ctx.Computers().GetByComputerId(c.ComputerId)
            Assert.Equal("host", read.Dns(0).Hostname)
            Assert.Equal({"10.0.0.1", "10.0.0.2"}, read.Dns(0).SearchServerOrder)
            Assert.Equal("TAG-1", read.AssetTag)
        End Sub

        <Fact>
        Public Sub Preview_ExtraFieldNameAnyCaseAndUnknownField()
            Dim ctx = TestDatabase.NewContext()
            Dim id = ComputerJobTests.NewComputer(ctx).ComputerId
            Dim f = ComputerJobTests.NewExtraFields(id)
            ' The key joins the upper-case prefix "EDF.n" to f(0), the first value NewExtraFields
            ' returns, and must still match; the expected "own1" depends on what that helper
            ' stored.
            Assert.Equal("own1", ctx.Computers().GetColumnPreviewData("EDF.n" & f(0), id))
            ' An unknown extra field gives an empty string, not an exception.
            Assert.Equal("", ctx.Computers().GetColumnPreviewData("edf.nosuchfield", id))
        End Sub

        <Fact>
        Public Sub Catalog_ProcessorSpeedIsInGhz()
            Dim ctx = TestDatabase.NewContext()
            Dim id = ComputerJobTests.NewComputer(ctx).ComputerId
            ' The first processor keeps the default handle of 0 and runs at 2400 MHz; the second
            ' has handle 1 and runs at 3000 MHz.
            ctx.Computers().SaveAllInventoryProcessors(id, {New ManagedComputerProcessor With {.Speed = 2400}, New ManagedComputerProcessor With {.ProcessorHandle = 1, .Speed = 3000}})
            ' FieldAccess is an SQL expression taken from the lookup table for this object-model
            ' path, reached through a cast to the concrete repository.
            Dim access = CType(ctx.Computers(), ManagedSqlComputerRepository).GetObjectModelLookupInformation()("Computer.Hardware.ProcessorSpeed.Ghz").FieldAccess
            ' The expected 2.4 is 2400 / 1000, so the expression must read the handle-0 processor
            ' and not the 3000 MHz one; CDbl lets whatever numeric type the driver returns compare
            ' as Double.
            Assert.Equal(2.4, CDbl(Sql.RetrieveDataSet($"SELECT {access} FROM Computers WHERE ComputerID = {id}").Tables(0).Rows(0)(0)))
        End Sub

        <Fact>
        Public Sub FieldMaps_LoadRolesVideoCardsAndProcesses()
            Dim ctx = TestDatabase.NewContext()
            ' c comes straight from NewComputer and is not re-read, so its lists start unloaded
            ' and the field map has to load them through ctx.
            Dim c = ComputerJobTests.NewComputer(ctx)
            ' Each run gets a fresh detection GUID from the helper.
            Dim roleId = Sql.ExecuteInsertGetIdentifier($"INSERT INTO RoleDefinitions (RoleName, RoleDetectionGuid) VALUES ('Web', '{ComputerJobTests.NewGuid()}')")
            ' The three inserts go in one batch separated by semicolons, so the connection has to
            ' accept multi-statement text.
            Sql.ExecuteStatement($"INSERT INTO ComputerRoleDefinitions (ComputerID, RoleDefinitionID, Type) VALUES ({c.ComputerId}, {roleId}, 1);" &
                $"INSERT INTO Inv_VideoCard (ComputerID, VideoProcessor) VALUES ({c.ComputerId}, 'gpu');" &
                $"INSERT INTO Processes (ComputerID, Name) VALUES ({c.ComputerId}, 'svc')")

            ' Role names come back wrapped in backticks.
            Assert.Equal("`Web`", c.GetValueFromFieldMap("Computer.DetectedRoleNames", ctx))
            Assert.Equal("gpu", c.GetValueFromFieldMap("Computer.VideoCardInformation.VideoCards", ctx)(0).VideoProcessor)
            ' The metadata walk loads an unloaded list by the computer's id, as the value walk does.
            Assert.NotNull(c.GetFieldMapInformation("Computer.Processes(1).Name", ctx))
            ' The processes load the same way here, after the metadata walk on the same path.
            Assert.Equal("svc", c.GetValueFromFieldMap("Computer.Processes", ctx)(0).Name)
        End Sub

        <Fact>
        Public Sub FieldMaps_LoadSoftwareChassisAndOSDriveLetter()
            Dim ctx = TestDatabase.NewContext()
            Dim id = ComputerJobTests.NewComputer(ctx).ComputerId
            ' The chassis is saved through the repository rather than by raw SQL.
            ctx.Computers().SaveAllInventoryChassis(id, {New ManagedComputerChassis With {.Manufacturer = "Lenovo", .ChassisType = "Desktop"}})
            ' 3221225472 bytes is 3 x 1073741824; it is larger than Int32 can hold, so the size
            ' has to stay 64-bit all the way through.
            Sql.ExecuteStatement($"INSERT INTO Software (ComputerID, Name, Size) VALUES ({id}, 'app', 3221225472);" &
                $"INSERT INTO Inv_OperatingSystem (ComputerID, SystemDrive) VALUES ({id}, 'C:')")
            ' The object is re-read so that its field-map walks start from stored data.
            Dim c = ctx.Computers().GetByComputerId(id)

            Dim software = c.GetValueFromFieldMap("Computer.SoftwareInformation.InstalledSoftware", ctx)(0)
            ' 3072 is 3221225472 / 1048576; CStr makes the check independent of SizeMB's numeric
            ' type.
            Assert.Equal({"app", "3072"}, {software.SoftwareName, CStr(software.SizeMB)})
            Assert.Equal("Lenovo", c.GetValueFromFieldMap("Computer.Chassis.Manufacturer", ctx))
            Assert.Equal("Desktop", c.GetValueFromFieldMap("Computer.Chassis.ChassisType", ctx))
            ' SystemDrive "C:" comes back as "C", without the colon.
            Assert.Equal("C", c.GetValueFromFieldMap("Computer.OSDriveLetter", ctx))
        End Sub

        <Fact>
        Public Sub DerivedValues_ProbeBitSystemDriveAndNoContext()
            ' Flag value 128 marks a probe, and OSSystemDrive tells the drive totals which drive
            ' is the system drive.
            Dim c As New ManagedComputer With {.Flags = 128, .OSSystemDrive = "C:"}
            Assert.True(c.IsProbe)
            ' 1024 is a larger non-zero value without the 128 bit, and it must not count as a
            ' probe.
            Assert.False(New ManagedComputer With {.Flags = 1024}.IsProbe)

            c.DriveInformation.Drives = {New ManagedComputerDrive With {.Letter = "C:", .Size = 100, .Internal = True, .SSD = True},
                                         New ManagedComputerDrive With {.Letter = "D:", .Size = 50, .Internal = True},
                                         New ManagedComputerDrive With {.Letter = "E:", .FileSystem = "CDFS"}}
            ' Only C: matches OSSystemDrive, so SystemSize is its 100.
            Assert.Equal(100L, c.DriveInformation.SystemSize)
            ' E: counts as optical because of its CDFS file system.
            Assert.Equal(1, c.DriveInformation.OpticalCount)
            ' Only D: counts as data, giving 50: C: is the system drive, and E: is neither
            ' internal nor sized.
            Assert.Equal(50L, c.DriveInformation.DataSize)
            Assert.True(c.DriveInformation.IsSystemDriveSSD)

            ' The call passes no context, and it must give an empty string rather than fail.
            Assert.Equal("", c.GetValueFromFieldMap("Computer.Edf.any"))

            ' The version number does not depend on the culture's decimal separator.
            Dim culture = Threading.Thread.CurrentThread.CurrentCulture
            ' de-DE uses a comma as its decimal separator.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                ' Major 6 and minor 3 must give 6.3 under that culture.
                Assert.Equal(6.3, New ManagedComputer With {.OSMajorVersion = 6, .OSMinorVersion = 3}.OSVersionNumeric)
            Finally
                ' Runs in Finally so that a failed assertion cannot leave the thread's culture
                ' changed for later tests.
                Threading.Thread.CurrentThread.CurrentCulture = culture
            End Try
        End Sub

    End Class

End Namespace
