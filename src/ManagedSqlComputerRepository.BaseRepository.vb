Imports System.Text.RegularExpressions
Partial Public Class ManagedSqlComputerRepository
    Implements IManagedComputerRepository

    ''' <summary>
    ''' Every synchronous method needs this repository.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository
    ''' <summary>
    ''' This is Nothing when the two-argument constructor is used, and the Async methods throw in
    ''' that case.
    ''' </summary>
    Private _sqlRepositoryAsync As IManagedSqlRepositoryAsync
    ''' <summary>
    ''' Supplies the client and location repositories whose search entries
    ''' GetObjectModelLookupInformation merges in.
    ''' </summary>
    Private _context As IContext

    ''' <summary>
    ''' The parameters are ByRef but are only read. The fields keep the references that were passed
    ''' in.
    ''' </summary>
    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef argSqlRepositoryAsync As IManagedSqlRepositoryAsync, ByRef context As IContext)
        ' The references are stored exactly as passed, with no Nothing check.
        ' GetObjectModelLookupInformation is the only method that copes with a Nothing
        ' argSqlRepository, because it skips its extra-field query in that case. Every other
        ' synchronous read and write dereferences _sqlRepository directly and throws
        ' NullReferenceException when it is Nothing.
        _sqlRepository = argSqlRepository
        ' Passing Nothing here behaves the same as the two-argument constructor. Each Async method
        ' tests this field before it builds any SQL and throws at once, so nothing is written and
        ' argComputer or entity is left as it was.
        _sqlRepositoryAsync = argSqlRepositoryAsync
        ' The context is not checked either. A Nothing context only shows up when
        ' GetObjectModelLookupInformation builds its lookup and calls Clients() and Locations() on
        ' it, which then throws NullReferenceException.
        _context = context
    End Sub
    ''' <summary>
    ''' Synchronous-only form. The async repository stays Nothing, so CreateAsync, UpdateAsync,
    ''' DeleteAsync and GetAllAsync throw.
    ''' </summary>
    Public Sub New(ByRef argSqlRepository As IManagedSqlRepository, ByRef context As IContext)
        ' Every synchronous read and write in this class goes through the repository stored here.
        ' This form is therefore complete for callers that never use the Async methods.
        _sqlRepository = argSqlRepository
        ' The field is set explicitly even though a new field already starts as Nothing, so both
        ' constructors visibly assign all three fields. The Async methods compare against exactly
        ' this value.
        _sqlRepositoryAsync = Nothing
        ' The context is handled as in the three-argument constructor: it is stored as given and
        ' first used when the search lookup is built.
        _context = context
    End Sub

    ''' <summary>
    ''' This is the column set that Create, Update and their async forms write. ComputerId is never
    ''' set here: Create leaves it to the database identity, and Update puts it in the WHERE clause.
    ''' Columns that only GetSettableDataFromDataRow reads, such as VirusScanner, LastContact,
    ''' ServiceVersion and the BIOS and OS inventory, are never written by this class.
    ''' </summary>
    Private Sub AddQuickSetData(argHelper As SqlHelper, argComputer As IManagedComputer)
        ' Flags is a bit field. The search entries test single bits of this column, such as 1, 16
        ' and 2048, but this call writes the whole value. Every bit is therefore replaced at once
        ' by whatever argComputer.Flags holds, including bits the caller never meant to change.
        argHelper.AddQuickSetData("Flags", argComputer.Flags, SqlHelper.ColumnTypes.SqlText)
        ' On the read side Name goes through ToString, so a null Name in the table comes back as
        ' an empty string rather than Nothing.
        argHelper.AddQuickSetData("Name", argComputer.Name, SqlHelper.ColumnTypes.SqlText)
        ' TotalMemory is in MB. The Computer.Hardware.MemoryTotal.GB search entry divides this
        ' column by 1024 and rounds, so 16303 stored here reads as 16 GB there.
        argHelper.AddQuickSetData("TotalMemory", argComputer.TotalMemory, SqlHelper.ColumnTypes.SqlText)
        ' GetAllByClientId filters on this column. Changing ClientId and then calling Update moves
        ' the computer out of one client's list and into another's.
        argHelper.AddQuickSetData("ClientId", argComputer.ClientId, SqlHelper.ColumnTypes.SqlText)
        ' GetAllByLocationId filters on LocationId in the same way, so an Update that changes it
        ' moves the computer between location lists.
        argHelper.AddQuickSetData("LocationId", argComputer.LocationId, SqlHelper.ColumnTypes.SqlText)
        ' BiosName is the column that the Computer.Hardware.Model search entry reads, so the model
        ' shown in search is whatever text is written here.
        argHelper.AddQuickSetData("BiosName", argComputer.BiosName, SqlHelper.ColumnTypes.SqlText)
        ' BiosFlash is the column behind the Computer.Bios.FlashVersion search entry.
        argHelper.AddQuickSetData("BiosFlash", argComputer.BiosFlash, SqlHelper.ColumnTypes.SqlText)
        ' BiosVer is the column behind the Computer.Bios.Version search entry. The SMBIOS version
        ' is a separate column in inv_bios that this method never writes.
        argHelper.AddQuickSetData("BiosVer", argComputer.BiosVer, SqlHelper.ColumnTypes.SqlText)
        ' BiosMFG is the column that the Computer.Hardware.Manufacturer search entry reads.
        argHelper.AddQuickSetData("BiosMFG", argComputer.BiosMFG, SqlHelper.ColumnTypes.SqlText)
        ' AssetDate is written with the date column type. The Computer.Asset.TagAge entries
        ' measure days, weeks and months from it in SQL, so a null here makes all of those ages
        ' null.
        argHelper.AddQuickSetData("AssetDate", argComputer.AssetDate, SqlHelper.ColumnTypes.SqlDateTime)
        ' MAC is read by the Computer.Network.MacAddress entry as Computers.Mac. MySQL column
        ' names ignore case, so both spellings reach the same column.
        argHelper.AddQuickSetData("MAC", argComputer.MAC, SqlHelper.ColumnTypes.SqlText)
        ' LastUsername is the column that the Computer.OS.LastUserName search entry reads.
        argHelper.AddQuickSetData("LastUsername", argComputer.LastUsername, SqlHelper.ColumnTypes.SqlText)
        ' LocalAddress is what Computer.Network.LocalAddress reads, and it comes back through
        ' ToString, so null becomes an empty string on ManagedComputer.
        argHelper.AddQuickSetData("LocalAddress", argComputer.LocalAddress, SqlHelper.ColumnTypes.SqlText)
        ' RouterAddress is the column behind Computer.Network.RouterAddress and follows the same
        ' ToString rule on reading.
        argHelper.AddQuickSetData("RouterAddress", argComputer.RouterAddress, SqlHelper.ColumnTypes.SqlText)
        ' OS is the text that Computer.OS.IsServer searches for 'server'. Computer.OS.Type also
        ' uses it when the inventory OS name is null, so both search entries change when this
        ' value changes.
        argHelper.AddQuickSetData("OS", argComputer.OS, SqlHelper.ColumnTypes.SqlText)
        ' The value goes to Computers.Version, and the shared select reads it back qualified as
        ' Computers.Version. The inventory OS version is a different column in inv_operatingsystem
        ' that this method does not write.
        argHelper.AddQuickSetData("Version", argComputer.Version, SqlHelper.ColumnTypes.SqlText)
        ' Comment is free text. It is read back with ToString, so a null comment becomes an empty
        ' string.
        argHelper.AddQuickSetData("Comment", argComputer.Comment, SqlHelper.ColumnTypes.SqlText)
        ' The column is named ContactID while the property is ContactId.
        ' GetSettableDataFromDataRow looks the column up under the same ContactID name, so the
        ' write and the read stay paired.
        argHelper.AddQuickSetData("ContactID", argComputer.ContactId, SqlHelper.ColumnTypes.SqlText)
        ' WarrantyEnd is written as a date. It is the column behind Computer.Asset.WarrantyEndDate
        ' and behind both warranty flags in the search lookup.
        argHelper.AddQuickSetData("WarrantyEnd", argComputer.WarrantyEnd, SqlHelper.ColumnTypes.SqlDateTime)
        ' Domain is also read back by GetSettableDataFromDataRow. There a null Domain becomes
        ' Nothing rather than an empty string.
        argHelper.AddQuickSetData("Domain", argComputer.Domain, SqlHelper.ColumnTypes.SqlText)
        ' Only Dns(0) is stored, as Hostname:Suffix:servers with the servers joined by ';'.
        ' Hostname pc1, suffix lan and servers ns1 and ns2 give 'pc1:lan:ns1;ns2', and a Nothing
        ' server list gives 'pc1:lan:'. GetSettableDataFromDataRow splits this text on ':' to
        ' rebuild the entry, so Hostname and Suffix must not contain ':'.
        argHelper.AddQuickSetData("DNSInfo", If(argComputer.Dns Is Nothing OrElse argComputer.Dns.Count = 0, Nothing, String.Format("{0}:{1}:{2}", argComputer.Dns(0).Hostname, argComputer.Dns(0).Suffix, String.Join(";", If(argComputer.Dns(0).SearchServerOrder, New List(Of String))))), SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Copies whatever columns the row has onto argComputer, so a query may select any subset of
    ''' the columns in GetComputerSelectStatement. Fields up to LTAddedDate keep their old value
    ''' when their column is absent or unusable. From AntivirusName on, most fields are reset to
    ''' Nothing, False or 0 instead.
    ''' </summary>
    Private Sub GetSettableDataFromDataRow(argRow As DataRow, argComputer As ManagedComputer)
        ' CLng throws InvalidCastException on a null cell. Flags and TotalMemory must therefore be
        ' non-null whenever they are selected.
        If argRow.Table.Columns.Contains("Flags") Then argComputer.Flags = CLng(argRow("Flags"))
        ' When the column is present, Name is never left as Nothing, because a null cell becomes
        ' an empty string through ToString. When the column is absent, the old Name stays.
        If argRow.Table.Columns.Contains("Name") Then argComputer.Name = argRow("Name").ToString
        ' CLng accepts any numeric cell and rounds a fraction to the nearest even whole number, so
        ' 1023.5 becomes 1024.
        If argRow.Table.Columns.Contains("TotalMemory") Then argComputer.TotalMemory = CLng(argRow("TotalMemory"))
        ' The raw cell is assigned directly. A null ClientId or LocationId cannot convert to
        ' Integer and throws.
        If argRow.Table.Columns.Contains("ClientId") Then argComputer.ClientId = argRow("ClientId")
        ' LocationId has the same raw assignment as ClientId. The value read here is what
        ' GetAllByLocationId filters on.
        If argRow.Table.Columns.Contains("LocationId") Then argComputer.LocationId = argRow("LocationId")
        ' The four BIOS text fields all use ToString. Each becomes an empty string, not Nothing,
        ' when its cell is null, and keeps its old value when its column is absent.
        If argRow.Table.Columns.Contains("BiosName") Then argComputer.BiosName = argRow("BiosName").ToString
        ' BiosFlash is the same text column that AddQuickSetData writes, so a read followed by
        ' Update round-trips it.
        If argRow.Table.Columns.Contains("BiosFlash") Then argComputer.BiosFlash = argRow("BiosFlash").ToString
        ' BiosVer round-trips through AddQuickSetData in the same way.
        If argRow.Table.Columns.Contains("BiosVer") Then argComputer.BiosVer = argRow("BiosVer").ToString
        ' BiosMFG round-trips the same way, and it is also the column behind the hardware
        ' manufacturer search entry.
        If argRow.Table.Columns.Contains("BiosMFG") Then argComputer.BiosMFG = argRow("BiosMFG").ToString
        ' IsDate on the text rejects both null and unparseable values, and AssetDate then keeps
        ' its previous value.
        If argRow.Table.Columns.Contains("AssetDate") AndAlso IsDate(argRow("AssetDate").ToString()) Then argComputer.AssetDate = Convert.ToDateTime(argRow("AssetDate"))
        ' MAC, LastUsername, LocalAddress, RouterAddress, OS and Version all follow the same
        ' ToString rule: a present but null cell gives an empty string, and an absent column keeps
        ' the old value.
        If argRow.Table.Columns.Contains("MAC") Then argComputer.MAC = argRow("MAC").ToString
        If argRow.Table.Columns.Contains("LastUsername") Then argComputer.LastUsername = argRow("LastUsername").ToString
        If argRow.Table.Columns.Contains("LocalAddress") Then argComputer.LocalAddress = argRow("LocalAddress").ToString
        If argRow.Table.Columns.Contains("RouterAddress") Then argComputer.RouterAddress = argRow("RouterAddress").ToString
        If argRow.Table.Columns.Contains("OS") Then argComputer.OS = argRow("OS").ToString
        If argRow.Table.Columns.Contains("Version") Then argComputer.Version = argRow("Version").ToString
        ' Processors holds a single text value. GetColumnPreviewData maps the name
        ' processorsstring to this column, and the per-processor rows come from
        ' GetAllInventoryProcessors instead.
        If argRow.Table.Columns.Contains("Processors") Then argComputer.ProcessorsString = argRow("Processors").ToString
        ' Comment follows the ToString rule, so an empty comment and a null comment read the same.
        If argRow.Table.Columns.Contains("Comment") Then argComputer.Comment = argRow("Comment").ToString
        ' ContactID is assigned as the raw cell, like ClientId, so the property's own type decides
        ' what a null cell does.
        If argRow.Table.Columns.Contains("ContactID") Then argComputer.ContactId = argRow("ContactID")
        ' WarrantyEnd uses the same text test as AssetDate. On a new ManagedComputer, a null or
        ' unparseable warranty date leaves the property at its default.
        If argRow.Table.Columns.Contains("WarrantyEnd") AndAlso IsDate(argRow("WarrantyEnd").ToString()) Then argComputer.WarrantyEnd = Convert.ToDateTime(argRow("WarrantyEnd"))
        ' IsNumeric rejects null and non-numeric cells, and VirusScannerId then stays unchanged.
        If argRow.Table.Columns.Contains("VirusScanner") AndAlso IsNumeric(argRow("VirusScanner").ToString()) Then argComputer.VirusScannerId = Convert.ToInt32(argRow("VirusScanner"))
        ' VirusDefs is copied as text and not parsed here. The DefinitionFileAge search entries do
        ' the date arithmetic on the same column in SQL.
        If argRow.Table.Columns.Contains("VirusDefs") Then argComputer.VirusDefintionFileEncodedDate = argRow("VirusDefs").ToString
        ' This has the same numeric guard as VirusScanner. A null or non-numeric cell leaves
        ' VirusActiveProtectionActive unchanged, and a 1 or 0 is stored as an Integer.
        If argRow.Table.Columns.Contains("VirusAP") AndAlso IsNumeric(argRow("VirusAP").ToString()) Then argComputer.VirusActiveProtectionActive = Convert.ToInt32(argRow("VirusAP"))
        ' These three dates keep their old value, and are not reset, when the column is missing or
        ' does not hold a date.
        If argRow.Table.Columns.Contains("LastContact") AndAlso IsDate(argRow("LastContact")) Then argComputer.LastContactDate = Convert.ToDateTime(argRow("LastContact"))
        ' Unlike AssetDate and WarrantyEnd, IsDate is given the raw cell here rather than its
        ' text. A DateTime cell passes directly, and a DBNull cell fails the test.
        If argRow.Table.Columns.Contains("LastInventory") AndAlso IsDate(argRow("LastInventory")) Then argComputer.LastInventoryDate = Convert.ToDateTime(argRow("LastInventory"))
        ' DateAdded is mapped to LTAddedDate under the same keep-on-failure rule, so a computer
        ' with a null DateAdded shows the object's previous or default date.
        If argRow.Table.Columns.Contains("DateAdded") AndAlso IsDate(argRow("DateAdded")) Then argComputer.LTAddedDate = Convert.ToDateTime(argRow("DateAdded"))
        ' ServiceVersion is the last field that keeps its old value when its column is absent. A
        ' present but null cell becomes an empty string.
        If argRow.Table.Columns.Contains("ServiceVersion") Then argComputer.ServiceVersion = argRow("ServiceVersion").ToString
        ' This is a single-line If, so the Else also runs when the column is absent. The field is
        ' cleared rather than kept.
        If argRow.Table.Columns.Contains("VirusScannerName") AndAlso Not IsDBNull(argRow("VirusScannerName")) Then argComputer.AntivirusName = argRow("VirusScannerName").ToString Else argComputer.AntivirusName = Nothing
        ' BIOSDate is cleared, not kept, when the value is missing, null or not a date.
        If argRow.Table.Columns.Contains("BiosDate") AndAlso Not IsDBNull(argRow("BiosDate")) AndAlso IsDate(argRow("BiosDate")) Then argComputer.BIOSDate = CDate(argRow("BiosDate")) Else argComputer.BIOSDate = Nothing
        ' A null or absent SMBiosVersion gives Nothing. The earlier ToString fields give an empty
        ' string for a null cell instead.
        If argRow.Table.Columns.Contains("SMBiosVersion") AndAlso Not IsDBNull(argRow("SMBiosVersion")) Then argComputer.BIOSSMBIOSVersion = argRow("SMBiosVersion").ToString Else argComputer.BIOSSMBIOSVersion = Nothing
        ' The raw cell is assigned to IsBiosUEFI, which is set to False in the Else branch, so a
        ' computer without an inventory BIOS row reads as not UEFI.
        If argRow.Table.Columns.Contains("UEFISupport") AndAlso Not IsDBNull(argRow("UEFISupport")) Then argComputer.IsBiosUEFI = argRow("UEFISupport") Else argComputer.IsBiosUEFI = False
        ' There is no Else branch here. A null or absent Portable keeps the previous
        ' IsBiosPortable.
        If argRow.Table.Columns.Contains("Portable") AndAlso Not IsDBNull(argRow("Portable")) Then argComputer.IsBiosPortable = argRow("Portable")
        ' The shared select aliases ib.VirtualMachine to BiosVirtualMachine. Without that alias
        ' this test never finds the column, and the Else branch always sets False.
        If argRow.Table.Columns.Contains("BiosVirtualMachine") AndAlso Not IsDBNull(argRow("BiosVirtualMachine")) Then argComputer.BiosVirtualMachine = argRow("BiosVirtualMachine") Else argComputer.BiosVirtualMachine = False
        ' The colon is a statement separator inside the single-line If, so both assignments belong
        ' to the Then branch. 'C:\' gives OSSystemDrive 'C:\' and OSDriveLetter 'C'. The Else
        ' branch clears only OSSystemDrive, so OSDriveLetter keeps its previous value when the
        ' drive is missing.
        If argRow.Table.Columns.Contains("SystemDrive") AndAlso Not IsDBNull(argRow("SystemDrive")) Then argComputer.OSSystemDrive = argRow("SystemDrive").ToString : argComputer.OSDriveLetter = Left(argComputer.OSSystemDrive, 1) Else argComputer.OSSystemDrive = Nothing
        ' 0 stands in for an unknown version. A computer with no inv_operatingsystem row therefore
        ' reads as major 0 here and as minor 0 on the next line.
        If argRow.Table.Columns.Contains("MajorVersion") AndAlso Not IsDBNull(argRow("MajorVersion")) Then argComputer.OSMajorVersion = argRow("MajorVersion") Else argComputer.OSMajorVersion = 0
        ' MinorVersion has the same rule, so major 10 with a null minor gives OSMajorVersion 10
        ' and OSMinorVersion 0.
        If argRow.Table.Columns.Contains("MinorVersion") AndAlso Not IsDBNull(argRow("MinorVersion")) Then argComputer.OSMinorVersion = argRow("MinorVersion") Else argComputer.OSMinorVersion = 0
        ' AssetTag is read here but AddQuickSetData does not write it, so Create and Update never
        ' change the stored tag, whatever the object holds.
        If argRow.Table.Columns.Contains("AssetTag") AndAlso Not IsDBNull(argRow("AssetTag")) Then argComputer.AssetTag = argRow("AssetTag") Else argComputer.AssetTag = Nothing
        ' A null Domain becomes Nothing here. AddQuickSetData writes Domain back, so a read
        ' followed by Update keeps the stored value.
        If argRow.Table.Columns.Contains("Domain") AndAlso Not IsDBNull(argRow("Domain")) Then argComputer.Domain = argRow("Domain") Else argComputer.Domain = Nothing

        ' Errors inside this block are swallowed so that a malformed DNSInfo does not stop the
        ' row. Dns then keeps its previous value, and ServicePack below is still read.
        Try
            ' A null or absent DNSInfo clears Dns through the outer Else. A malformed value
            ' instead keeps the old list, because its exception is swallowed.
            If argRow.Table.Columns.Contains("DNSInfo") AndAlso Not IsDBNull(argRow("DNSInfo")) Then
                ' An empty string is treated like null, and Dns becomes Nothing.
                If Not String.IsNullOrEmpty(argRow("DNSInfo")) Then
                    ' A fresh list is built, so the new Dns never shares entries with the old one.
                    Dim dnsList As New List(Of IManagedComputerInventoryDns)
                    ' The text must have the form Hostname:Suffix:servers, so 'pc1:lan:ns1;ns2'
                    ' gives 'pc1', 'lan' and 'ns1;ns2'. Text with fewer than two colons has no
                    ' third part, and the next line then throws into the Catch.
                    Dim dataElements() As String = argRow("DNSInfo").ToString.Split(":"c)
                    ' An empty third part, which AddQuickSetData writes for a Nothing server list,
                    ' gives a list holding one empty string rather than an empty list.
                    Dim searchElements() As String = dataElements(2).Split(";"c)
                    ' Any parts after the third, produced by extra ':' characters, are ignored.
                    Dim dns As New ManagedComputerDns With {.Hostname = dataElements(0), .Suffix = dataElements(1), .SearchServerOrder = searchElements.ToList}

                    ' Only one entry is built, matching AddQuickSetData, which writes only Dns(0).
                    dnsList.Add(dns)

                    ' The new list replaces the property, so nothing from an earlier Dns list
                    ' survives a successful parse.
                    argComputer.Dns = dnsList
                Else
                    ' An empty string clears Dns, as it would on a computer whose stored DNSInfo
                    ' was written with no Dns entries.
                    argComputer.Dns = Nothing
                End If
            Else
                ' An absent column also clears Dns, so a narrow select without DNSInfo does not
                ' keep the old list.
                argComputer.Dns = Nothing
            End If
        Catch ex As Exception

        End Try

        ' ServicePack is read after the Try block, so it is set even when DNSInfo fails to parse.
        If argRow.Table.Columns.Contains("ServicePack") AndAlso Not IsDBNull(argRow("ServicePack")) Then
            ' The raw cell is assigned. The shared select takes it from ios.ServicePack, so a
            ' computer without an OS inventory row goes to the Else branch.
            argComputer.ServicePack = argRow("ServicePack")
        Else
            ' The field is cleared rather than kept, in line with the other inventory fields from
            ' AntivirusName onward.
            argComputer.ServicePack = Nothing
        End If
    End Sub

#Region "IManagedBaseRepository methods"
    ''' <summary>
    ''' Inserts a Computers row from the AddQuickSetData columns. The new identity is written back
    ''' into argComputer.ComputerId and is also returned.
    ''' </summary>
    Public Function Create(argComputer As IManagedComputer) As Integer Implements IManagedRepository(Of IManagedComputer).Create
        ' The table name given to SqlHelper is the target of the INSERT built below.
        Dim helper As New SqlHelper("Computers")

        ' Values are taken from argComputer as they are. Nothing is validated or defaulted before
        ' the insert, so a Nothing property is passed on unchanged.
        AddQuickSetData(helper, argComputer)

        ' Storing the identity on argComputer means the same object can go straight to Update or
        ' Delete, which both filter on ComputerId.
        argComputer.ComputerId = _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickInsertSqlStatment(False, False))

        ' The id is also returned, for callers that do not keep the object.
        Return argComputer.ComputerId
    End Function

    ''' <summary>
    ''' Deletes only the Computers row that matches ComputerId. This method issues no statement
    ''' against the inventory tables.
    ''' </summary>
    Public Function Delete(entity As IManagedComputer) As Integer Implements IManagedRepository(Of IManagedComputer).Delete

        Dim deleteHelper As New SqlHelper("Computers")
        ' ComputerId is the only condition. An entity that was never created still has id 0, so it
        ' matches only a row whose id is 0.
        deleteHelper.AddQuickWhereData("ComputerId", entity.ComputerId, SqlHelper.ColumnTypes.SqlInteger)

        ' Whatever ExecuteInsertGetIdentifier returns for the DELETE text is passed back to the
        ' caller unchanged.
        Return _sqlRepository.ExecuteInsertGetIdentifier(deleteHelper.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Shared select for every computer read method. The left joins keep computers that have no
    ''' VirusScanners, Inv_Bios or inv_OperatingSystem row, and those columns then come back null,
    ''' which GetSettableDataFromDataRow maps to Nothing, False or 0. VirusScanners.Name and
    ''' ib.VirtualMachine are aliased because they are read as VirusScannerName and
    ''' BiosVirtualMachine. The method expects at most one Inv_Bios and one inv_OperatingSystem row
    ''' per computer, since extra rows repeat the computer in GetAll. Callers append their own
    ''' WHERE, so this text must not contain one.
    ''' </summary>
    Private Function GetComputerSelectStatement() As String
        ' Each continuation starts with a space and the last ends with one, so the pieces stay
        ' separated and callers can append ' WHERE ...'. The backquoted aliases are MySQL syntax.
        ' Columns whose names also appear in a joined table are qualified, such as Computers.Name
        ' alongside ios.Name. A new column must be added here and in GetSettableDataFromDataRow
        ' before any reader sees it.
        Return "Select Computers.ComputerId,Computers.Name,Flags,TotalMemory,ClientId,LocationId,BiosName,BiosFlash,BiosVer,BiosMFG," +
            " AssetDate, MAC,LastUsername,LocalAddress,RouterAddress,OS,Computers.Version,Processors,Comment,ContactId,WarrantyEnd," +
            " VirusScanner,VirusDefs,VirusAP,LastContact,LastInventory,DateAdded,ServiceVersion," +
            " VirusScanners.Name as `VirusScannerName`, Computers.Domain, Computers.DNSInfo, Computers.AssetTag,ib.BiosDate, ib.SMBiosVersion, ib.UEFISupport," +
            " ib.Portable, ib.VirtualMachine as `BiosVirtualMachine`," +
            " ios.SystemDrive,ios.MajorVersion, ios.MinorVersion, ios.Name, ios.ServicePack" +
            " From Computers" +
            " Left Join VirusScanners On (VirusScanners.VSCanid = Computers.VirusScanner)" +
            " Left Join Inv_Bios ib on (Computers.Computerid = ib.ComputerId)" +
            " left join inv_OperatingSystem ios on (Computers.computerid = ios.computerid) "
    End Function

    ''' <summary>
    ''' Returns every computer, with no filter. Each result row becomes one ManagedComputer.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedComputer) Implements IManagedRepository(Of IManagedComputer).GetAll
        Dim sqlStatement As String
        ' The list is created before the query, so an empty or missing result returns an empty
        ' list and never Nothing.
        Dim computerList As IList(Of IManagedComputer) = New List(Of IManagedComputer)

        ' No WHERE is appended, so the whole Computers table is read into one DataSet.
        sqlStatement = GetComputerSelectStatement()

        ' The DataSet is disposed when the Using block ends, after every row has been mapped.
        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            ' IsDataSetPopulated guards the Tables(0) access. When it returns False, the loop is
            ' skipped and the empty list is returned.
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                ' No ORDER BY is given, so rows come back in whatever order the server returns
                ' them.
                For Each row As DataRow In dataSet.Tables(0).Rows
                    ' A fresh object per row means that fields GetSettableDataFromDataRow leaves
                    ' unchanged start from ManagedComputer defaults, not from the previous row.
                    Dim computer As New ManagedComputer()
                    ' ComputerId is set here because GetSettableDataFromDataRow does not read it.
                    computer.ComputerId = row("ComputerId")

                    ' Mapping runs after the id is set, and the mapper never writes ComputerId, so
                    ' the id always comes from this row.
                    GetSettableDataFromDataRow(row, computer)

                    ' Each result row adds one object, so a computer with two rows in a joined
                    ' inventory table appears twice in the list.
                    computerList.Add(computer)
                Next
            End If
        End Using

        Return computerList
    End Function

    ''' <summary>
    ''' Rewrites every AddQuickSetData column on the row whose ComputerId matches entity.ComputerId.
    ''' </summary>
    Public Function Update(entity As IManagedComputer) As Integer Implements IManagedRepository(Of IManagedComputer).Update
        ' The update targets the Computers table only. Inventory tables are written by the
        ' SaveAllInventory methods.
        Dim helper As New SqlHelper("Computers")
        ' ComputerId goes into the WHERE clause as the only condition, so only the row with that
        ' id is changed.
        helper.AddQuickWhereData("ComputerId", entity.ComputerId, SqlHelper.ColumnTypes.SqlInteger)

        ' Every AddQuickSetData column is overwritten. A property left at its default on entity
        ' therefore overwrites the stored value, so load the computer first when changing a single
        ' field.
        AddQuickSetData(helper, entity)

        ' The UPDATE runs through ExecuteInsertGetIdentifier, and its result is returned as it is.
        Return _sqlRepository.ExecuteInsertGetIdentifier(helper.BuildQuickUpdateSqlStatment(False))
    End Function
#End Region

#Region "IManagedRepostory methods"

    ''' <summary>
    ''' Returns Nothing when no row matches. argComputerId is an Integer, so only digits reach the
    ''' WHERE text. If the joins return several rows, only the first is used.
    ''' </summary>
    Public Function GetByComputerId(argComputerId As Integer) As IManagedComputer Implements IManagedComputerRepository.GetByComputerId
        Dim helper As New SqlHelper("Computers")
        ' ComputerId comes from the argument because GetSettableDataFromDataRow does not set it.
        Dim computer As New ManagedComputer With {.ComputerId = argComputerId}
        Dim sqlStatement As String

        ' For id 42 this appends ' WHERE Computers.ComputerId = 42' to the shared select.
        sqlStatement = String.Format("{0} WHERE Computers.ComputerId = {1}", GetComputerSelectStatement(), argComputerId.ToString)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            ' An empty result returns Nothing rather than a blank object, so callers must test for
            ' Nothing before they use the result.
            If Not SqlHelper.IsDataSetPopulated(dataSet) Then
                Return Nothing
            End If

            Dim row As DataRow = dataSet.Tables(0).Rows(0)

            ' ComputerId is not read back from the row, so the returned id is always
            ' argComputerId.
            GetSettableDataFromDataRow(row, computer)

        End Using

        Return computer
    End Function

    ''' <summary>
    ''' Same read as GetAll, limited to one client. argClientID is an Integer, so only digits reach
    ''' the WHERE text.
    ''' </summary>
    Public Function GetAllByClientId(argClientID As Integer) As IList(Of IManagedComputer) Implements IManagedComputerRepository.GetAllByClientId
        Dim sqlStatement As String
        Dim computerList As IList(Of IManagedComputer) = New List(Of IManagedComputer)

        ' ClientID 7 appends ' WHERE Computers.ClientID = 7' to the shared select, so only that
        ' client's computers are read.
        sqlStatement = String.Format("{0} WHERE Computers.ClientID = {1}", GetComputerSelectStatement(), argClientID.ToString)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                ' One object is made per row, in server order, as in GetAll.
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim computer As New ManagedComputer()
                    ' The id comes from the row here, unlike GetByComputerId, which takes it from
                    ' the argument.
                    computer.ComputerId = row("ComputerId")

                    ' Row mapping follows the same keep, clear and default rules as GetAll.
                    GetSettableDataFromDataRow(row, computer)

                    computerList.Add(computer)
                Next
            End If
        End Using

        Return computerList
    End Function

    ''' <summary>
    ''' Same read as GetAll, limited to one location. argLocationID is an Integer, so only digits
    ''' reach the WHERE text.
    ''' </summary>
    Public Function GetAllByLocationId(argLocationID As Integer) As IList(Of IManagedComputer) Implements IManagedComputerRepository.GetAllByLocationId
        Dim sqlStatement As String
        Dim computerList As IList(Of IManagedComputer) = New List(Of IManagedComputer)

        ' LocationID 3 appends ' WHERE Computers.LocationID = 3' to the shared select.
        sqlStatement = String.Format("{0} WHERE Computers.LocationID = {1}", GetComputerSelectStatement(), argLocationID.ToString)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                ' One object is made per row, with no ORDER BY, as in GetAllByClientId.
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim computer As New ManagedComputer()
                    ' As in GetAll, ComputerId is set from the row before the mapper runs.
                    computer.ComputerId = row("ComputerId")

                    GetSettableDataFromDataRow(row, computer)

                    computerList.Add(computer)
                Next
            End If
        End Using

        Return computerList
    End Function

    ''' <summary>
    ''' Returns one sample value for a search column. The value comes from the computer given by
    ''' argTargetId when that is above 0, and otherwise from a random row. Names starting with edf.
    ''' read extra-field data, and names starting with processors., memory. or chassis. return a
    ''' fixed placeholder. Every other name is treated as a Computers column. The result is an empty
    ''' string when nothing is found or the name is rejected.
    ''' </summary>
    Public Function GetColumnPreviewData(argColumnName As String, Optional argTargetId As Integer = Nothing) As String Implements IManagedComputerRepository.GetColumnPreviewData
        ' Every branch assigns sqlStatement before it is used, so the empty starting value is
        ' never sent to the database.
        Dim sqlStatement As String = ""

        ' Quick return for EDF data
        If argColumnName.ToLower.StartsWith("edf.") Then
            ' The name goes inside a quoted LIKE pattern, so backslashes and single quotes are
            ' doubled first: a'b\c becomes a''b\\c.
            Dim edfName As String = argColumnName.Substring(4).Replace("\", "\\").Replace("'", "''")
            ' argTargetId defaults to Nothing, which is 0 for an Integer, so this test means
            ' argTargetId > 0.
            If argTargetId > Nothing Then
                ' FORM = 1 is the filter that every extra-field query in this class uses.
                sqlStatement = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE `extrafield`.`FORM`={0} AND `extrafield`.`Name` LIKE '{1}' AND `extrafielddata`.`ID` = {2};", ManagedConstants.ManagedTypeComputer, edfName, argTargetId)
            Else
                ' With no target, ORDER BY RAND() LIMIT 1 picks one random field value.
                sqlStatement = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE FORM={0} AND Name LIKE '{1}' ORDER BY RAND() LIMIT 1;", ManagedConstants.ManagedTypeComputer, edfName)
            End If

            ' The result is read as in the column branch below: the first cell of the first row,
            ' as text.
            Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                ' AndAlso stops at the first failed test, so a Nothing DataSet, a missing table
                ' and an empty table all lead to the empty string below.
                If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                    ' A null value becomes an empty string through ToString, which callers cannot
                    ' tell apart from no match.
                    Return dataSet.Tables(0).Rows(0)(0).ToString
                End If
            End Using
            ' The edf. branch always returns here, so it never falls through to the column query.
            Return ""
        Else
            ' Check  multi-table records '
            If argColumnName.ToLower.StartsWith("processors.") Then
                ' Any name under processors., such as processors.name, gets the placeholder. Only
                ' the exact name processorsstring is mapped to a column.
                Return "--Not yet available--"
            ElseIf argColumnName.ToLower.StartsWith("memory.") Then
                ' The prefix test uses ToLower, so Memory.Size and MEMORY.size both take this
                ' branch.
                Return "--Not yet available--"
            ElseIf argColumnName.ToLower.StartsWith("chassis.") Then
                ' chassis. names also return the placeholder without running a query.
                Return "--Not yet available--"
            ElseIf argColumnName.ToLower = "processorsstring" Then
                ' ManagedComputer.ProcessorsString is stored in the Processors column.
                argColumnName = "processors"
            End If
        End If

        ' The column name is placed into the SQL text unquoted, so only letters, digits,
        ' underscores and dots are accepted. Anything else returns an empty string: Name passes,
        ' but Name,OS is rejected because of the comma.
        If Not Regex.IsMatch(argColumnName, "^[A-Za-z0-9_.]+$") Then
            ' A rejected name returns the same empty string as a miss, so a caller cannot tell the
            ' two apart.
            Return ""
        End If

        ' This is the same test as in the edf. branch: 0 or a negative id means a random row.
        If argTargetId > Nothing Then
            ' Name with target 42 gives 'SELECT Name FROM Computers WHERE ComputerId = 42;'. A
            ' dotted name such as Computers.Name passes the pattern and is used as a qualified
            ' column.
            sqlStatement = String.Format("SELECT {0} FROM {1} WHERE {2} = {3};", argColumnName, "Computers", "ComputerId", argTargetId)
        Else
            ' ORDER BY RAND() sorts the whole Computers table to choose one row, so the cost grows
            ' with the table.
            sqlStatement = String.Format("SELECT {0} FROM {1} ORDER BY RAND() LIMIT 1", argColumnName, "Computers")
        End If

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            ' The guards are the same as in the edf. branch: no DataSet, no table or no row
            ' returns the empty string.
            If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                ' The value is the first column of the first row. A null cell gives an empty
                ' string.
                Return dataSet.Tables(0).Rows(0)(0).ToString
            End If
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Roles linked to one computer. Type 1 rows are returned whether or not they are currently
    ''' detected. Other rows need CurrentlyDetected = 1, and Type 2 rows are never returned.
    ''' </summary>
    Public Function GetAllDetectedRoles(computerId As Integer) As IList(Of IManagedDetectedRole) Implements IManagedComputerRepository.GetAllDetectedRoles
        Dim sqlStatement As String
        Dim roleList As IList(Of IManagedDetectedRole) = New List(Of IManagedDetectedRole)

        ' For computer 42 the filter keeps rows with crd.ComputerId = 42 that are either Type 1,
        ' or detected and not Type 2. A Type 3 row with CurrentlyDetected 0 is dropped, and a Type
        ' 1 row with CurrentlyDetected 0 is kept.
        sqlStatement = String.Format(
                "SELECT crd.RoleDefinitionId,crd.SerialKey,crd.ProductKey,crd.Type,rd.RoleName,rd.RoleType,rd.RoleSubType,rd.RoleDetectionGuid " +
                "FROM computerroledefinitions crd " +
                "JOIN roledefinitions rd ON (crd.RoleDefinitionId = rd.RoleDefinitionId) " +
                "where(crd.ComputerId = {0} And ((Crd.type = 1) Or ((crd.CurrentlyDetected = 1) And (crd.Type <> 2)))) ", computerId)

        ' The join to roledefinitions is an inner join, so a computer role whose definition row is
        ' missing is not returned.
        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                ' Each matching row becomes one role, so a role stored twice for the computer
                ' appears twice.
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim computerRole As New ManagedDetectedRole
                    ' RoleId is assigned from the raw RoleDefinitionId cell.
                    computerRole.RoleId = row("RoleDefinitionId")
                    ' The text columns use ToString, so a null name, key, type or GUID becomes an
                    ' empty string.
                    computerRole.RoleName = row("RoleName").ToString
                    computerRole.SerialKey = row("SerialKey").ToString
                    computerRole.ProductKey = row("ProductKey").ToString
                    computerRole.RoleType = row("RoleType").ToString
                    computerRole.RoleSubType = row("RoleSubType").ToString
                    computerRole.RoleGuid = row("RoleDetectionGuid").ToString
                    ' CInt throws if Type is null.
                    If CInt(row("Type")) = 1 Then
                        ' Only Type 1 is reported as manually assigned. Every other type that
                        ' passes the filter is reported as detected.
                        computerRole.IsManuallyAssigned = True
                    Else
                        computerRole.IsManuallyAssigned = False
                    End If
                    roleList.Add(computerRole)
                Next
            End If
        End Using

        Return roleList
    End Function

#End Region

#Region "IManagedComputerRespository methods"

    ''' <summary>
    ''' Returns one pair per computer extra field: the key is Computer.Edf.&lt;LTGuid&gt; and the
    ''' value is Computer.Edf.&lt;Name&gt;. The keys match the EDF entries that
    ''' GetObjectModelLookupInformation adds.
    ''' </summary>
    Public Function GetDynamicFieldMapNames() As IList(Of KeyValuePair(Of String, String)) Implements IManagedComputerRepository.GetDynamicFieldMapNames
        Dim sqlStatement As String
        ' The list is returned empty, never Nothing, when there are no extra fields.
        Dim efList As IList(Of KeyValuePair(Of String, String)) = New List(Of KeyValuePair(Of String, String))
        Dim efKeyValuePair As KeyValuePair(Of String, String)

        ' Extra field data is in a form
        sqlStatement = "SELECT LTGuid,Name FROM ExtraField WHERE FORM= 1"

        ' One query reads every extra field that matches the FORM filter. There is no per-computer
        ' condition, because the result describes fields, not values.
        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            ' When no rows come back, the list stays empty.
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    ' Columns are read by position: 0 is LTGuid and 1 is Name, as ordered in the
                    ' SELECT.
                    efKeyValuePair = New KeyValuePair(Of String, String)("Computer.Edf." + row.Item(0).ToString, "Computer.Edf." + row.Item(1).ToString)
                    ' Pairs are not deduplicated, so two fields that share an LTGuid give two
                    ' pairs with the same key.
                    efList.Add(efKeyValuePair)
                Next
            End If
        End Using

        Return efList
    End Function

    ''' <summary>
    ''' Extra-field values for one computer. Rows whose Id equals computerId belong to that
    ''' computer, and rows with Id 0 are included as well. With a positive computerId, DESC order
    ''' lists the computer's own rows first.
    ''' </summary>
    Public Function GetExtraFieldData(computerId As Integer) As IList(Of IManagedExtraFieldData) Implements IManagedComputerRepository.GetExtraFieldData
        Dim sqlStatement As String
        Dim extraFieldDataList As IList(Of IManagedExtraFieldData) = New List(Of IManagedExtraFieldData)
        ' The set remembers which ExtraFieldIds have already been emitted, so each field appears
        ' once.
        Dim idList As HashSet(Of Integer) = New HashSet(Of Integer)
        Dim efID As Integer

        ' For computer 42, rows with id 42 sort before the id 0 rows. The first-wins check below
        ' therefore keeps the computer's own value and uses the id 0 value only for fields the
        ' computer has no row for. With a negative computerId, the id 0 rows sort first instead.
        sqlStatement = String.Format("SELECT efd.id,efd.ExtraFieldId, efd.Value,ef.Name,ef.LTGuid FROM ExtraField ef JOIN ExtraFieldData efd ON (ef.ID = efd.ExtraFieldID) WHERE (efd.ID={0} OR efd.id=0) AND ef.form = 1 ORDER BY Efd.id DESC ", computerId)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    ' The inner join matches ExtraFieldId to ef.ID, so this cell is never null
                    ' here.
                    efID = row.Item("ExtraFieldId")
                    ' The first occurrence wins, so a later row for the same field, which has a
                    ' lower id, is skipped.
                    If idList.Contains(efID) = False Then
                        Dim extraFieldData As New ManagedExtraFieldData
                        extraFieldData.ExtraFieldId = row.Item("ExtraFieldId")
                        ' The text columns use ToString, so a null Name, Value or LTGuid becomes
                        ' an empty string.
                        extraFieldData.ExtraFieldName = row.Item("Name").ToString
                        extraFieldData.ExtraFieldValue = row.Item("Value").ToString
                        extraFieldData.ExtraFieldGuid = row.Item("LTGuid").ToString
                        extraFieldDataList.Add(extraFieldData)
                        ' The id is recorded only after the object is added, so the next row with
                        ' this field id is skipped.
                        idList.Add(efID)
                    End If
                Next
            End If
        End Using

        Return extraFieldDataList
    End Function

    ''' <summary>
    ''' Cache for GetObjectModelLookupInformation. Each repository instance holds its own.
    ''' </summary>
    Private _computerObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing

    ''' <summary>
    ''' Returns the searchable computer properties keyed by name. The dictionary is built once and
    ''' returned as the cached instance, so every caller shares it and any change a caller makes
    ''' stays in the cache. It is rebuilt when empty or when doRefresh is True, and doRefresh is
    ''' passed on to the client and location repositories.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation) Implements IManagedComputerRepository.GetObjectModelLookupInformation
        ' Used only for the extra-field query near the end of the build.
        Dim sqlStatement As String
        ' Receives the client lookup and then the location lookup, one after the other.
        Dim relatedLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        ' Set for each extra-field row from that row's FType code.
        Dim evvaLinDataType As EvvaLinObjectModelInformation.DataTypeEnum
        ' Value list for one extra field, left empty when the field has none.
        Dim valueSelectStatement As String
        ' Text after the first '|' in Fill, for one extra field.
        Dim helpText As String
        ' valueJoinList and valueWhereList stay empty for every extra field, so those entries
        ' carry no join and no SQL expression.
        Dim valueJoinList As String
        Dim valueWhereList As String
        Dim objModInfo As EvvaLinObjectModelInformation
        ' Holds the display text for an extra field, and later the rewritten client and location
        ' keys.
        Dim newKey As String
        Dim newText As String
        Dim newCollectionNodes As String
        ' Holds Fill split on '~' for the choices, and later split on '|' for the help text.
        Dim columnListArray() As String

        ' Rebuild on first use, after a build that produced no entries, or on request.
        If _computerObjectModelLookup Is Nothing OrElse _computerObjectModelLookup.Count = 0 OrElse doRefresh = True Then
            ' The old instance is dropped rather than cleared, so a dictionary handed to an
            ' earlier caller keeps its entries while a new one is built.
            _computerObjectModelLookup = Nothing
            ' A new Dictionary with the default comparer has case-sensitive keys, so
            ' Computer.OS.Name and computer.os.name are different keys.
            _computerObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)

            With _computerObjectModelLookup
                ' Each entry passes these arguments in order: key, display text, collection node
                ' (empty for values taken once per computer), data type, optional value list,
                ' optional join written as table|condition, SQL expression, description, and
                ' prerequisite text. A value list starts with MYSQL: for a query or KVP: for
                ' key|text pairs joined by ||, and FMYSQL: and FKVP: also appear. DATEDIFF here
                ' counts calendar days, so definitions dated the 1st, checked on the 11th, give
                ' 10.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.DefinitionFileAge.Days",
                                                      "Computer.Antivirus.DefinitionFileAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "DATEDIFF(NOW(), Computers.VirusDefs)",
                                                      "How many days since the antivirus software's definition files were last updated.",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' The raw VirusDefs value, typed as a date. GetSettableDataFromDataRow keeps the
                ' same column as text, while the DefinitionFileAge entries treat it as a date in
                ' SQL, so the stored text must be one MySQL can compare as a date. A null
                ' VirusDefs gives NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.DefinitionFileDate",
                                                      "Computer.Antivirus.DefinitionFileDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "",
                                                      "Computers.VirusDefs",
                                                      "Date the antivirus software's definition files were last updated.",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' VirusAP is used directly as the boolean, so any non-zero value reads as enabled
                ' and a null stays NULL. GetSettableDataFromDataRow reads the same column into
                ' VirusActiveProtectionActive as an Integer.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.IsActiveProtectionEnabled",
                                                      "Computer.Antivirus.IsActiveProtectionEnabled",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "Computers.VirusAP",
                                                      "Is the antivirus software's auto-protect feature enabled?",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' Any VirusScanner id above 0 counts as installed. An id of 0 or null gives 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.IsInstalled",
                                                      "Computer.Antivirus.IsInstalled",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF(Computers.VirusScanner>0, 1, 0)",
                                                      "True if antivirus software installed.",
                                                      "")

                ' The join is written as table|condition, here VirusScanners on VSCanId =
                ' Computers.VirusScanner. The value list is a query over the same table.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.Name",
                                                      "Computer.Antivirus.Name",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "MYSQL: Select NAME from VirusScanners",
                                                      "VirusScanners|VirusScanners.VSCanId=Computers.VirusScanner",
                                                      "VirusScanners.Name",
                                                      "Name of antivirus software installed on computer.",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' The Applications entries share this node and the Software join on ComputerId, so
                ' each value belongs to one installed program rather than to the computer.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.InstallDate",
                                                      "Computer.Applications.InstallDate",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "Software.DateInstalled",
                                                      "Date the software was installed.",
                                                      "")

                ' Software.Location is the column that GetAllInventorySoftware reads into
                ' InstallLocation. Here a null location stays NULL, while that reader turns it
                ' into an empty string.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.InstallPath",
                                                      "Computer.Applications.InstallPath",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "Software.Location",
                                                      "File location of the installed software.",
                                                      "")

                ' Each Software row for the computer gives one value, so 200 installed programs
                ' give 200 names in the Applications collection. GetAllInventorySoftware maps this
                ' column to SoftwareName.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Name",
                                                      "Computer.Applications.Name",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "Software.Name",
                                                      "Name of the installed software.",
                                                      "")

                ' Software.Size is in bytes. A null size reads as 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Size.B",
                                                      "Computer.Applications.Size.B",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "IFNULL(Software.Size,0)",
                                                      "Size of the software in Bytes.",
                                                      "")

                ' Software.Uninstall is the text that GetAllInventorySoftware exposes as
                ' UninstallMethod, even though this key calls it a path.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.UninstallPath",
                                                      "Computer.Applications.UninstallPath",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "Software.Uninstall",
                                                      "Tool to use to uninstall the software.",
                                                      "")

                ' Typed TypeVersion, like Computer.Bios.SMBIOSVersion. The value is the
                ' Software.Version text as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Version",
                                                      "Computer.Applications.Version",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "Software.Version",
                                                      "Version number of the software.",
                                                      "")

                ' The comparison uses the database clock. A null WarrantyEnd gives null rather
                ' than 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.IsInWarranty",
                                                      "Computer.Asset.IsInWarranty",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "(Computers.WarrantyEnd > now())",
                                                      "Returns True if computer is within warranty.",
                                                      "Computer.Hardware.IsWarrantyAvailable is True")

                ' A warranty date in 1970 or earlier counts as no known warranty, and a null date
                ' also fails the test.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.IsWarrantyAvailable",
                                                      "Computer.Asset.IsWarrantyAvailable",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "(Year(Computers.WarrantyEnd) > 1970)",
                                                      "Returns True if computer has a known warranty date.",
                                                      "")

                ' Create and Update never write AssetTag, so this searches the tag exactly as it
                ' stands in the table.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.Tag",
                                                      "Computer.Asset.Tag",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.AssetTag",
                                                      "Asset tag of the computer.",
                                                      "")

                ' DATEDIFF ignores the time of day, so an AssetDate at 23:59 yesterday is 1 day
                ' old.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.TagAge.Days",
                                                      "Computer.Asset.TagAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "DATEDIFF(NOW(), Computers.AssetDate)",
                                                      "How old the asset tag is in days.",
                                                      "")

                ' AssetDate as stored, the value AddQuickSetData writes with the date column type.
                ' The TagAge entries derive their ages from it.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.TagDate",
                                                      "Computer.Asset.TagDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "",
                                                      "Computers.AssetDate",
                                                      "Date of the asset tag.",
                                                      "")

                ' WarrantyEnd as stored. AddQuickSetData writes it, and IsInWarranty and
                ' IsWarrantyAvailable test the same column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.WarrantyEndDate",
                                                      "Computer.Asset.WarrantyEndDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "",
                                                      "Computers.WarrantyEnd",
                                                      "Date the longest warranty is scheduled to end coverage.",
                                                      "")

                ' Computers.BiosFlash needs no join, since it is one of the BIOS text columns on
                ' the Computers row that AddQuickSetData writes.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.FlashVersion",
                                                      "Computer.Bios.FlashVersion",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.BiosFlash",
                                                      "Flash Version.",
                                                      "")

                ' With no inv_bios row this gives NULL, while GetSettableDataFromDataRow maps the
                ' same missing value to IsBiosUEFI = False.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.IsUEFI",
                                                      "Computer.Bios.IsUEFI",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "inv_bios.UEFISupport",
                                                      "True if the motherboard supports UEFI BIOS.",
                                                      "")

                ' The shared select reads this column as ib.SMBiosVersion. It is separate from
                ' Computers.BiosVer, which Computer.Bios.Version reads.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.SMBIOSVersion",
                                                      "Computer.Bios.SMBIOSVersion",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "inv_bios.SMBiosVersion",
                                                      "SMBIOS version (defines what info is available from BIOS)",
                                                      "")

                ' BIOSDate is text parsed as month/day/year (%m/%d/%Y). Text in any other layout
                ' gives NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.StartDate",
                                                      "Computer.Bios.StartDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "STR_TO_DATE(inv_bios.BIOSDate, '%m/%d/%Y')",
                                                      "BIOS Install Date",
                                                      "")

                ' Every CurrentConfig entry joins ComputerConfig on ComputerId. A computer with no
                ' ComputerConfig row gives NULL for all of them.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.BallonTipTitleText",
                                                      "Computer.CurrentConfig.BallonTipTitleText",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.BalloonTipTItleText",
                                                      "Title text for balloon tips from the agent's tray messages",
                                                      "")

                ' The key says BrandingTrayText but the column is ComputerConfig.TrayText.
                ' Searches use the key, and the expression supplies the column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.BrandingTrayText",
                                                      "Computer.CurrentConfig.BrandingTrayText",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.TrayText",
                                                      "Branded text that appears when hovering on the tray icon",
                                                      "")

                ' Reads ComputerConfig.CacheDir under the longer key CacheDirectory.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.CacheDirectory",
                                                      "Computer.CurrentConfig.CacheDirectory",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.CacheDir",
                                                      "The location of the cache directory",
                                                      "")

                ' Uses the same ComputerConfig join as the other CurrentConfig entries, and
                ' CacheUsername is read as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.CacheUsername",
                                                      "Computer.CurrentConfig.CacheUsername",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.CacheUsername",
                                                      "Cache directory username",
                                                      "")

                ' The stored column is HeartbeatFrequency, which this entry exposes as
                ' HeartbeatInterval.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.HeartbeatInterval",
                                                      "Computer.CurrentConfig.HeartbeatInterval",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.HeartbeatFrequency",
                                                      "Interval (in seconds) between agent heartbeats",
                                                      "")

                ' No IFNULL is applied, so a null port or a missing config row stays NULL, unlike
                ' IsHeartbeatEnabled.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.HeartbeatPort",
                                                      "Computer.CurrentConfig.HeartbeatPort",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.HeartbeatPort",
                                                      "The heartbeat server's port (default is NULL)",
                                                      "")

                ' The heartbeat server text as stored, NULL when the computer has no
                ' ComputerConfig row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.HeartbeatServer",
                                                      "Computer.CurrentConfig.HeartbeatServer",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.HeartbeatServer",
                                                      "Web address for heartbeat server (default is NULL)",
                                                      "")

                ' IFNULL makes a missing config row or a null value read as disabled (0).
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.IsHeartbeatEnabled",
                                                      "Computer.CurrentConfig.IsHeartbeatEnabled",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "IFNULL(ComputerConfig.HeartbeatEnable, 0)",
                                                      "Is the agent heartbeat enabled?",
                                                      "")

                ' There is no IFNULL here, unlike IsHeartbeatEnabled, so a computer without a
                ' ComputerConfig row gives NULL rather than 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.IsRSSEnabled",
                                                      "Computer.CurrentConfig.IsRSSEnabled",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.EnableRSS",
                                                      "Is the RSS feed enabled?",
                                                      "")

                ' Proxy server text from ComputerConfig, NULL when no config row exists.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.ProxyServer",
                                                      "Computer.CurrentConfig.ProxyServer",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.ProxyServer",
                                                      "Proxy server address",
                                                      "")

                ' Proxy user name from ComputerConfig, read through the same join.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.ProxyUsername",
                                                      "Computer.CurrentConfig.ProxyUsername",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.ProxyUsername",
                                                      "Proxy username",
                                                      "")

                ' The key spells the number as a word and the column uses a digit, so Four reads
                ' RSSFeedAddress4.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.RSSFeedAddressFour",
                                                      "Computer.CurrentConfig.RSSFeedAddressFour",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.RSSFeedAddress4",
                                                      "RSS Feed 4 Address",
                                                      "")

                ' One reads RSSFeedAddress1. The four feed entries differ only in this digit.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.RSSFeedAddressOne",
                                                      "Computer.CurrentConfig.RSSFeedAddressOne",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.RSSFeedAddress1",
                                                      "RSS Feed 1 Address",
                                                      "")

                ' Three reads RSSFeedAddress3.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.RSSFeedAddressThree",
                                                      "Computer.CurrentConfig.RSSFeedAddressThree",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.RSSFeedAddress3",
                                                      "RSS Feed 3 Address",
                                                      "")

                ' Two reads RSSFeedAddress2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.RSSFeedAddressTwo",
                                                      "Computer.CurrentConfig.RSSFeedAddressTwo",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.RSSFeedAddress2",
                                                      "RSS Feed 2 Address",
                                                      "")

                ' ComputerConfig.ServerAddress as stored, NULL when the computer has no
                ' ComputerConfig row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.ServerAddress",
                                                      "Computer.CurrentConfig.ServerAddress",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.ServerAddress",
                                                      "Web address for the EvvaLin server",
                                                      "")

                ' The key ends in Text, but the column is ComputerConfig.TechConnectedTitle.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.TechnicianConnectedText",
                                                      "Computer.CurrentConfig.TechnicianConnectedText",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.TechConnectedTitle",
                                                      "Message to display when a technician remotely accesses a computer",
                                                      "")

                ' Reads ComputerConfig.TempDir under the key TemporaryDirectory.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.TemporaryDirectory",
                                                      "Computer.CurrentConfig.TemporaryDirectory",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.TempDir",
                                                      "The location of the temporary file directory",
                                                      "")

                ' TicketFromName comes from ComputerConfig, not from the Tickets table, so there
                ' is one value per computer and the collection node is empty.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.TicketFromName",
                                                      "Computer.CurrentConfig.TicketFromName",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.TicketFromName",
                                                      "Service Tickets -> Ticket From Label",
                                                      "")

                ' Also a ComputerConfig column, so it gives one value per computer.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.CurrentConfig.TicketSubjectName",
                                                      "Computer.CurrentConfig.TicketSubjectName",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "ComputerConfig|ComputerConfig.ComputerId=Computers.ComputerId",
                                                      "ComputerConfig.TicketSubjectName",
                                                      "Service Tickets -> Ticket Subject Label",
                                                      "")

                ' Qualified as Computers.Name because inv_operatingsystem, which other entries
                ' join, also has a Name column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.General.Name",
                                                      "Computer.General.Name",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.Name",
                                                      "Name of the computer.",
                                                      "")

                ' Computers.LastUserName is the column AddQuickSetData writes as LastUsername.
                ' MySQL column names ignore case.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.LastUserName",
                                                      "Computer.OS.LastUserName",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.LastUserName",
                                                      "Last user logged into the machine.",
                                                      "")

                ' The key says hardware manufacturer, but the column is Computers.BiosMFG, just as
                ' Computer.Hardware.Model reads BiosName.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.Manufacturer",
                                                      "Computer.Hardware.Manufacturer",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.BiosMFG",
                                                      "BIOS Manufacturer.",
                                                      "")

                ' Counts the computer's inv_memoryslots rows whose FormFactor is not 5, which is
                ' Chip in the FormFactor value list. A computer with no slot rows gives NULL,
                ' because SUM over no rows is NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemorySlotsTotal",
                                                      "Computer.Hardware.MemorySlotsTotal",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "(Select SUM(IF(inv_memoryslots.FormFactor <> 5, 1, 0)) FROM inv_memoryslots WHERE inv_memoryslots.computerid = computers.computerid)",
                                                      "Total number of memory slots in the computer",
                                                      "")

                ' Counts slots whose Size is above 128 MB, so a module of 128 MB or less is not
                ' counted. The IsInUse entry tests Size > 0 instead. Sizes 8192, 8192 and 0 give
                ' 2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemorySlotsUsed",
                                                      "Computer.Hardware.MemorySlotsUsed",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "(Select SUM(IF(inv_memoryslots.Size > 128, 1, 0)) FROM inv_memoryslots WHERE inv_memoryslots.computerid = computers.computerid)",
                                                      "Number of memory slots used by the computer",
                                                      "")

                ' MAX needs no filter for speed 0, because any non-zero speed is higher. If every
                ' slot reports 0 the result is 0, and with no slot rows it is NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemorySpeedMax",
                                                      "Computer.Hardware.MemorySpeedMax",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "(SELECT MAX(inv_memoryslots.speed) FROM inv_memoryslots WHERE inv_memoryslots.computerid = computers.computerid)",
                                                      "Highest memory stick speed <> 0 in Megahertz",
                                                      "")

                ' The speed <> 0 condition keeps slots that report 0 from becoming the minimum, so
                ' speeds 0, 2400 and 2666 give 2400. If every slot is 0, MIN over no rows gives
                ' NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemorySpeedMin",
                                                      "Computer.Hardware.MemorySpeedMin",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "(SELECT MIN(inv_memoryslots.speed) FROM inv_memoryslots WHERE inv_memoryslots.computerid = computers.computerid AND inv_memoryslots.speed <> 0)",
                                                      "Lowest memory stick speed <> 0 in Megahertz",
                                                      "")

                ' TotalMemory is in MB: 16303 / 1024 = 15.92, which rounds to 16. A null
                ' TotalMemory reads as 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemoryTotal.GB",
                                                      "Computer.Hardware.MemoryTotal.GB",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL(ROUND(Computers.TotalMemory/1024,0),0)",
                                                      "Total amount of RAM available to computer in GB",
                                                      "")

                ' The raw TotalMemory, with null read as 0. The GB entry above divides the same
                ' value by 1024 and rounds it.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.MemoryTotal.MB",
                                                      "Computer.Hardware.MemoryTotal.MB",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL(Computers.TotalMemory,0)",
                                                      "Total amount of RAM available to computer in MB",
                                                      "")

                ' Computers.BiosName, the column that the object model exposes as BiosName and
                ' that AddQuickSetData writes.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.Model",
                                                      "Computer.Hardware.Model",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.BiosName",
                                                      "BIOS Name.",
                                                      "")

                ' When there are several processors, the slowest one's MHz is used.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.ProcessorSpeed.Mhz",
                                                      "Computer.Hardware.ProcessorSpeed.Mhz",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "(SELECT MIN(Speed) FROM Inv_processor WHERE inv_processor.computerid = Computers.Computerid)",
                                                      "Processor speed for the computer in MHz.",
                                                      "")

                ' Counts days between calendar dates, ignoring the time of day.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.AddedAge.Days",
                                                      "Computer.EvvaLin.AddedAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "DATEDIFF(NOW(), Computers.DateAdded)",
                                                      "How many days since the computer was added to the EvvaLin Server.",
                                                      "")

                ' TIMESTAMPDIFF counts whole units only. A computer added 45 days ago is 1 month
                ' old, and one added 13 days ago is 1 week old.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.AddedAge.Months",
                                                      "Computer.EvvaLin.AddedAge.Months",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MONTH, Computers.DateAdded, NOW())",
                                                      "How many months since the computer was added to the EvvaLin Server.",
                                                      "")

                ' Whole weeks from DateAdded to now, so 20 days gives 2 and 6 days gives 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.AddedAge.Weeks",
                                                      "Computer.EvvaLin.AddedAge.Weeks",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(WEEK, Computers.DateAdded, NOW())",
                                                      "How many weeks since the computer was aqdded to the EvvaLin Server.",
                                                      "")

                ' Computers.DateAdded as stored. The AddedAge entries measure from this same
                ' column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.AddedDate",
                                                      "Computer.EvvaLin.AddedDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "",
                                                      "Computers.DateAdded",
                                                      "When the computer was added to the EvvaLin Server.",
                                                      "")

                ' Flags bit tests. A Flags value of 2064 (2048 + 16) makes this entry and
                ' Computer.Hardware.IsVirtual both 1. The other Flags bits tested below are 1, 4,
                ' 64, 128, 1024, 4096 and 16384.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsMaster",
                                                      "Computer.EvvaLin.IsMaster",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 16) <> 0, 1, 0)",
                                                      "True if the computer is considered a Master computer.",
                                                      "")

                ' Bit 128 of Flags. A Flags value of 144 (128 + 16) sets this entry and the bit-16
                ' entry together.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsProbe",
                                                      "Computer.EvvaLin.IsProbe",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 128) <> 0, 1, 0)",
                                                      "True if the computer is performing Probe functions.",
                                                      "")

                ' Computers.LastContact as stored. The LastContactAge entries, the online test and
                ' Computer.OS.UptimeStatus all derive their values from this column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.LastContactDate",
                                                      "Computer.EvvaLin.LastContactDate",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "",
                                                      "Computers.LastContact",
                                                      "Last time the computer communicated with the EvvaLin server.",
                                                      "")

                ' Roles have no expression or join. The value list query supplies the role GUIDs
                ' and names.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.Roles",
                                                      "Computer.EvvaLin.Roles",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeRole,
                                                      "FMYSQL: Select RoleDetectionGuid, RoleName from RoleDefinitions",
                                                      "",
                                                      "",
                                                      "Whether computer is assigned a specific role or not.",
                                                      "")

                ' The MemorySlots entries join inv_memoryslots on ComputerId, so each value
                ' belongs to one slot row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.AssetTag",
                                                      "Computer.MemorySlots.AssetTag",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.AssetTag",
                                                      "Memory module's OEM Asset tag",
                                                      "")

                ' Bank text for each slot row, read as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Bank",
                                                      "Computer.MemorySlots.Bank",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.Bank",
                                                      "Memory slot's physical bank location",
                                                      "")

                ' Data width in bits. Computer.MemorySlots.IsECC compares it with TotalWidth.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.DataWidth",
                                                      "Computer.MemorySlots.DataWidth",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.DataWidth",
                                                      "Memory module's data width in bits",
                                                      "")

                ' The key says Details, but the column read is inv_memoryslots.Name.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Details",
                                                      "Computer.MemorySlots.Details",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.Name",
                                                      "Memory slot's motherboard reference name",
                                                      "")

                ' The FormFactor codes map to names through this key|text list. Code 5, Chip, is
                ' the one MemorySlotsTotal leaves out.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.FormFactor",
                                                      "Computer.MemorySlots.FormFactor",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FKVP:3|SIMM||9|DIMM||13|SODIMM||8|Proprietary||4|SIP||5|Chip||6|DIP||7|ZIP||10|TSOP||11|Rowofchips||12|RIMM||14|SRIMM||15|FBDIMM||2|Unknown||1|Other",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.FormFactor",
                                                      "Memory slot's form factor",
                                                      "")

                ' A width above the data width means extra check bits: TotalWidth 72 over
                ' DataWidth 64 gives 1, and equal widths give 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.IsECC",
                                                      "Computer.MemorySlots.IsECC",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "IF(inv_memoryslots.TotalWidth > inv_memoryslots.DataWidth, 1, 0)",
                                                      "Does this memory module support Error Correction Codes?",
                                                      "")

                ' Any non-zero Size marks the slot as holding a module.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.IsInUse",
                                                      "Computer.MemorySlots.IsInUse",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "IF(inv_memoryslots.Size > 0, 1, 0)",
                                                      "Does this memory slot contain a memory board?",
                                                      "")

                ' Manufacturer text for each slot row. GetAllInventoryMemorySlots reads the same
                ' column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Manufacturer",
                                                      "Computer.MemorySlots.Manufacturer",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.Manufacturer",
                                                      "Memory module's manufacturer",
                                                      "")

                ' Part number text for each slot, as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.PartNumber",
                                                      "Computer.MemorySlots.PartNumber",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.PartNumber",
                                                      "Memory module's part number",
                                                      "")

                ' The key is Serial, but the column is SerialNumber.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Serial",
                                                      "Computer.MemorySlots.Serial",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.SerialNumber",
                                                      "Memory module's manufacturer-allocated serial number",
                                                      "")

                ' The raw size in MB for each slot. Size.GB floors it, IsInUse tests it against 0,
                ' and MemorySlotsUsed tests it against 128.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Size.MB",
                                                      "Computer.MemorySlots.Size.MB",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.Size",
                                                      "Total amount of memory available on memory module in MB",
                                                      "")

                ' SaveAllInventoryMemorySlots writes this column from the SlotHande property.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.SlotHandle",
                                                      "Computer.MemorySlots.SlotHandle",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.SlotHandle",
                                                      "Memory slot's unique internal identifier",
                                                      "")

                ' Speed for each slot in MHz. MemorySpeedMin and MemorySpeedMax aggregate this
                ' same column across the computer's slots.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Speed",
                                                      "Computer.MemorySlots.Speed",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.Speed",
                                                      "Memory module's speed in MHz",
                                                      "")

                ' The type names come from the cim_memorytype table.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Type",
                                                      "Computer.MemorySlots.Type",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FMYSQL:SELECT MemoryType, Description FROM cim_memorytype",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "inv_memoryslots.MemoryType",
                                                      "Type of memory slot",
                                                      "")

                ' Computers.Domain, written by AddQuickSetData and read back by
                ' GetSettableDataFromDataRow.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Network.Domain",
                                                      "Computer.Network.Domain",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.Domain",
                                                      "Domain of the computer.",
                                                      "")

                ' LocalAddress as stored on the Computers row, written by AddQuickSetData.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Network.LocalAddress",
                                                      "Computer.Network.LocalAddress",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.LocalAddress",
                                                      "Local IP Address of the computer.",
                                                      "")

                ' Computers.Mac reaches the column AddQuickSetData writes as MAC, since column
                ' names ignore case.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Network.MacAddress",
                                                      "Computer.Network.MacAddress",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.Mac",
                                                      "MAC address of the computer.",
                                                      "")

                ' RouterAddress as stored on the Computers row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Network.RouterAddress",
                                                      "Computer.Network.RouterAddress",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.RouterAddress",
                                                      "Router address of the computer.",
                                                      "")

                ' Takes the first character of SystemDrive, so "C:" gives C.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.DriveLetter",
                                                      "Computer.OS.DriveLetter",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "LEFT(inv_operatingsystem.SystemDrive, 1)",
                                                      "Letter assigned to the system drive.",
                                                      "Computer.OS.Type = Windows")

                ' This class neither writes Computers.WinDir nor maps it onto ManagedComputer. The
                ' entry only reads it.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.InstallPath",
                                                      "Computer.OS.InstallPath",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.WinDir",
                                                      "Location of the windows directory (%windir%).",
                                                      "")

                ' Any OS text containing 'server' counts as a server.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.IsServer",
                                                      "Computer.OS.IsServer",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF(INSTR(computers.os, 'server')>0, 1, 0)",
                                                      "True if operating system is a server, otherwise false.",
                                                      "")

                ' The shared select reads this column as ios.Name. With no OS inventory row it is
                ' NULL, even when Computers.OS has text.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Name",
                                                      "Computer.OS.Name",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "inv_operatingsystem.name",
                                                      "Name of the Operating System.",
                                                      "")

                ' A non-negative Uptime gives 1 when LastContact is less than 15 minutes old, and
                ' 2 otherwise. A negative Uptime is passed through as one of the codes -1, -2 or
                ' -3. Uptime 300 with the last contact 20 minutes ago gives 2. Keep the 15 minutes
                ' in step with Computer.EvvaLin.IsOnline.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeStatus",
                                                      "Computer.OS.UptimeStatus",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FKVP:1|Running||2|Disconnected||-1|Shutdown||-2|Standby/Hibernate||-3|Service Updating",
                                                      "",
                                                      "IF(Computers.Uptime >= 0, IF(DATE_ADD(Computers.LastContact, INTERVAL 15 MINUTE) > NOW(), 1, 2), Computers.Uptime)",
                                                      "Current computer status (Running, Disconnected, Shutdown, Standby/Hibernate, Service Updating)",
                                                      "")

                ' inv_operatingsystem.Version is a different column from Computers.Version, which
                ' AddQuickSetData writes.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Version.Full",
                                                      "Computer.OS.Version.Full",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "inv_operatingsystem.Version",
                                                      "Full version of the operating system (includes service pack if applicable).",
                                                      "")

                ' A null here is NULL in search, while GetSettableDataFromDataRow maps the same
                ' null to OSMajorVersion 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Version.Major",
                                                      "Computer.OS.Version.Major",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "inv_operatingsystem.MajorVersion",
                                                      "OS Major version",
                                                      "")

                ' A missing part reads as 0, so major 10 with a null minor gives '10.0'. CONCAT
                ' returns text.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Version.MajorMinor",
                                                      "Computer.OS.Version.MajorMinor",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "CONCAT(IFNULL(inv_operatingsystem.majorversion, 0), '.', IFNULL(inv_operatingsystem.minorversion, 0))",
                                                      "OS version in 'major.minor' format",
                                                      "")

                ' Null handling matches the major version: NULL here, 0 on ManagedComputer.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Version.Minor",
                                                      "Computer.OS.Version.Minor",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                      "inv_operatingsystem.MinorVersion",
                                                      "OS Minor version",
                                                      "")

                ' LEAST returns the lowest sub-score, so 5.9, 7.2 and 6.1 give 5.9. In MySQL a
                ' null sub-score makes the result null.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEIScore",
                                                      "Computer.OS.Windows.WEIScore",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "LEAST(Computers.ScoreCPU, Computers.ScoreCPU, Computers.ScoreD3D, Computers.ScoreDisk, Computers.ScoreGraphics, Computers.ScoreMemory)",
                                                      "Windows Experience Index score (lowest of all Windows Experience Scores)",
                                                      "Computer.OS.Type = Windows")

                ' One of the sub-scores that the WEIScore entry takes the lowest of, read directly
                ' from Computers.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEIScoreCPU",
                                                      "Computer.OS.Windows.WEIScoreCPU",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "Computers.ScoreCPU",
                                                      "Windows Experience Index score for CPU",
                                                      "Computer.OS.Type = Windows")

                ' Another sub-score that feeds the WEIScore minimum.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEIScoreD3D",
                                                      "Computer.OS.Windows.WEIScoreD3D",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "Computers.ScoreD3D",
                                                      "Windows Experience Index score for 3D graphics",
                                                      "Computer.OS.Type = Windows")

                ' The disk sub-score, also part of the WEIScore minimum.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEIScoreDisk",
                                                      "Computer.OS.Windows.WEIScoreDisk",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "Computers.ScoreDisk",
                                                      "Windows Experience Index score for disk",
                                                      "Computer.OS.Type = Windows")

                ' The key is spelled WEISCoreGraphics with a capital C. The dictionary is
                ' case-sensitive, so lookups must use that exact spelling.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEISCoreGraphics",
                                                      "Computer.OS.Windows.WEISCoreGraphics",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "Computers.ScoreGraphics",
                                                      "Windows Experience Index score for 2D graphics",
                                                      "Computer.OS.Type = Windows")

                ' The memory sub-score, the last input to the WEIScore minimum.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.Windows.WEIScoreMemory",
                                                      "Computer.OS.Windows.WEIScoreMemory",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "Computers.ScoreMemory",
                                                      "Windows Experience Index score for memory",
                                                      "Computer.OS.Type = Windows")

                ' The Processes join on ComputerId gives one value per running process row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processes.Name",
                                                      "Computer.Processes.Name",
                                                      "Processes",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Processes|Processes.ComputerId = Computers.ComputerId",
                                                      "Processes.Name",
                                                      "Running process name",
                                                      "")

                ' Speed is in MHz, so 2592 / 1000 rounds to 2.6 GHz. Every Processors entry joins
                ' only rows with Enabled = 1, so disabled processors never supply a value.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.ClockSpeed.GHz",
                                                      "Computer.Processors.ClockSpeed.GHz",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "IFNULL(ROUND(inv_processor.Speed/1000,1),0)",
                                                      "Processor's clock speed in GHz",
                                                      "")

                ' The raw Speed in MHz from enabled processors only. The GHz entry above divides
                ' it by 1000.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.ClockSpeed.MHz",
                                                      "Computer.Processors.ClockSpeed.MHz",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Speed",
                                                      "Processor's clock speed in MHz",
                                                      "")

                ' Core count for each enabled processor row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Cores",
                                                      "Computer.Processors.Cores",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Cores",
                                                      "Number of independent processing units contained in the processor.",
                                                      "")

                ' Family codes are labelled from cim_processorfamily, which pairs ID with Value.
                ' The stored value is the code.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Family",
                                                      "Computer.Processors.Family",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FMYSQL:SELECT ID, Value FROM cim_processorfamily",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Family",
                                                      "Processor's family; processors within a given family generally have similar feature sets.",
                                                      "")

                ' Reads ProcessorHandle, the per-socket id that SaveAllInventoryProcessors writes.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.HandleCount",
                                                      "Computer.Processors.HandleCount",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.ProcessorHandle",
                                                      "Unique hardware identifier for processor socket",
                                                      "")

                ' MySQL accepts an unquoted name that starts with a digit, such as 64Bit, as long
                ' as the name is not all digits.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Is64Bit",
                                                      "Computer.Processors.Is64Bit",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.64Bit",
                                                      "Is the processor a 64-bit architecture?",
                                                      "")

                ' SaveAllInventoryProcessors writes this column as Dep. Column names ignore case,
                ' so DEP reaches it.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.IsDEPSupported",
                                                      "Computer.Processors.IsDEPSupported",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.DEP",
                                                      "Does this processor support Data Execution Prevention?",
                                                      "")

                ' HardwareThread is used as the boolean, and SaveAllInventoryProcessors writes it
                ' from HadHardwareThreading.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.IsHardwareThreaded",
                                                      "Computer.Processors.IsHardwareThreaded",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.HardwareThread",
                                                      "Does this processor support hardware-controlled threads?",
                                                      "")

                ' PowerControl is used as the boolean, and it is written from HasPowerControl.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.IsPowerControlEnabled",
                                                      "Computer.Processors.IsPowerControlEnabled",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.PowerControl",
                                                      "Does this processor support power control extensions?",
                                                      "")

                ' The column is spelled Virutalization, the same spelling
                ' GetAllInventoryProcessors and SaveAllInventoryProcessors use, so the three must
                ' stay in step.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.IsVirtualizationReady",
                                                      "Computer.Processors.IsVirtualizationReady",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Virutalization",
                                                      "Does this processor ready for virtual computer support?",
                                                      "")

                ' L1Cache, L2Cache and L3Cache are stored in KB. The .MB entries further down
                ' divide them by 1024.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L1Cache.KB",
                                                      "Computer.Processors.L1Cache.KB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.L1Cache",
                                                      "Size in Kilobytes of the Level 1 processor cache. A Level 1 cache is an small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' L2Cache is in KB. The L2Cache.MB entry floors it to whole MB.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L2Cache.KB",
                                                      "Computer.Processors.L2Cache.KB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.L2Cache",
                                                      "Size in Kilobytes of the Level 2 processor cache. Level 2 cache is a small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' L3Cache is in KB. L3Cache.MB floors it to whole MB.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L3Cache.KB",
                                                      "Computer.Processors.L3Cache.KB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.L3Cache",
                                                      "Size in Kilobytes of the Level 3 processor cache. Level 3 cache is a small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' Manufacturer text for each enabled processor row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Manufacturer",
                                                      "Computer.Processors.Manufacturer",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Manufacturer",
                                                      "Processor's manufacturing company",
                                                      "")

                ' Processor name for each enabled row. GetAllInventoryProcessors reads the same
                ' column into Name.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Name",
                                                      "Computer.Processors.Name",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Name",
                                                      "Processor's full make and model name",
                                                      "")

                ' Part number for each enabled processor row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.PartNumber",
                                                      "Computer.Processors.PartNumber",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.PartNumber",
                                                      "Processor's part number",
                                                      "")

                ' The key is Serial, but the column is SerialNumber.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Serial",
                                                      "Computer.Processors.Serial",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.SerialNumber",
                                                      "Processor's serial number",
                                                      "")

                ' Socket text for each enabled processor row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Socket",
                                                      "Computer.Processors.Socket",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Socket",
                                                      "Processor's socket type to connect to the motherboard",
                                                      "")

                ' Thread count for each enabled processor row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.Threads",
                                                      "Computer.Processors.Threads",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "inv_processor.Threads",
                                                      "Number of concurrent instructions that can be processed by each core scheduler",
                                                      "")

                ' The Services entries join Services on ComputerId, giving one value per service
                ' row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.DisplayName",
                                                      "Computer.Services.DisplayName",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.Display",
                                                      "Service's full display name",
                                                      "")

                ' Services.Driver is used directly as the boolean.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.IsDriver",
                                                      "Computer.Services.IsDriver",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.Driver",
                                                      "Is this service a driver?",
                                                      "")

                ' Service name for each Services row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.Name",
                                                      "Computer.Services.Name",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.Name",
                                                      "Service Name",
                                                      "")

                ' PathName text as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.PathName",
                                                      "Computer.Services.PathName",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.PathName",
                                                      "Service's execution path with any flag modifiers",
                                                      "")

                ' FIELD returns the position of RunLevels in the list 1 to 5. For the values 1 to
                ' 5 the position equals the value, and anything else, including null, gives 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.RunLevels",
                                                      "Computer.Services.RunLevels",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "FKVP:0|0||1|1||2|2||3|3||4|4||5|5",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "FIELD(RunLevels, 1, 2, 3, 4, 5)",
                                                      "The service's run level; returns 0 when no run level is found.",
                                                      "")

                ' Each startup text is both key and label, so a stored 'Auto' matches the pair
                ' Auto|Auto.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.StartupMethod",
                                                      "Computer.Services.StartupMethod",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "FKVP:Boot|Boot||System|System||Auto|Auto||Manual|Manual||Disabled|Disabled||Unknown|Unknown",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.Startup",
                                                      "Service's current startup method",
                                                      "")

                ' Multi-word states such as Stop Pending are plain keys. The separators are | and
                ' ||, so spaces inside keys are kept.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.State",
                                                      "Computer.Services.State",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "FKVP:Stopped|Stopped||Running|Running||Starting|Starting||Stop Pending|Stop Pending||Pause Pending|Pause Pending||Continue Pending|Continue Pending||Start Pending|Start Pending",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.State",
                                                      "Service's current execution state",
                                                      "")

                ' Service type text from Services.ServiceType, with the value list given as
                ' key|label pairs.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.Type",
                                                      "Computer.Services.Type",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "FKVP:Kernel Driver|Kernel Driver||File System Drive|File System Driver||Own Process|Own Process||Share Process|Share Process||Unknown|Unknown",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.ServiceType",
                                                      "Service type",
                                                      "")

                ' The account name the service runs under, as stored.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Services.Username",
                                                      "Computer.Services.Username",
                                                      "Services",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Services|services.ComputerId = Computers.ComputerId",
                                                      "Services.Username",
                                                      "Username used to execute service",
                                                      "")

                ' The Tickets entries join Tickets on ComputerId, giving one value per ticket.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.CCEmail",
                                                      "Computer.Tickets.CCEmail",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.CCEmail",
                                                      "Other email addresses to communicate ticket changes",
                                                      "")

                ' ContactDate for each ticket row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.ContactDate",
                                                      "Computer.Tickets.ContactDate",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.ContactDate",
                                                      "Date the LT computer ticket was last contacted",
                                                      "")

                ' DueDate for each ticket row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.DueDate",
                                                      "Computer.Tickets.DueDate",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.DueDate",
                                                      "Date the LT computer ticket was assigned to be due",
                                                      "")

                ' Levels 1 to 5 are listed with the same digit as key and label.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.Level",
                                                      "Computer.Tickets.Level",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "FKVP:1|1||2|2||3|3||4|4||5|5",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.Level",
                                                      "LT Computer Ticket level",
                                                      "")

                ' Priority numbers are labelled from ticketpriority by Priority and Name.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.Priority",
                                                      "Computer.Tickets.Priority",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "FMYSQL: Select Priority, Name from ticketpriority",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.Priority",
                                                      "LT Computer ticket's priority",
                                                      "")

                ' RequestorEmail for each ticket row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.RequestorEmail",
                                                      "Computer.Tickets.RequestorEmail",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.RequestorEmail",
                                                      "LT computer ticket requestor's email address",
                                                      "")

                ' The key says StartDate, but the column is Tickets.StartedDate.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.StartDate",
                                                      "Computer.Tickets.StartDate",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.StartedDate",
                                                      "Date the LT computer ticket was started",
                                                      "")

                ' Status is matched by TicketStatusID, and the names come from TicketStatus.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.Status",
                                                      "Computer.Tickets.Status",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FMYSQL: Select TicketStatusID, TicketStatus from TicketStatus",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.Status",
                                                      "Current LT Computer ticket status",
                                                      "")

                ' Subject text for each ticket row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.Subject",
                                                      "Computer.Tickets.Subject",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.Subject",
                                                      "LT computer ticket's subject line",
                                                      "")

                ' UpdateDate for each ticket row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.UpdateDate",
                                                      "Computer.Tickets.UpdateDate",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeDate,
                                                      "",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.UpdateDate",
                                                      "Date the LT computer ticket was last updated",
                                                      "")

                ' The stored value is Tickets.UserId. The value list pairs each UserID with its
                ' user name.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.Username",
                                                      "Computer.Tickets.Username",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "MYSQL: Select UserID, Name from users",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.UserId",
                                                      "LT Computer Ticket's user name",
                                                      "")

                ' Stores Tickets.ClientID and labels it from the Clients table. The entry is typed
                ' TypeText although the expression is an id.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Tickets.ClientName",
                                                      "Computer.Tickets.ClientName",
                                                      "Tickets",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "MYSQL: Select ClientID, Name from Clients",
                                                      "Tickets|Tickets.ComputerId=Computers.ComputerId",
                                                      "Tickets.ClientID",
                                                      "Client associated with LT Computer Ticket",
                                                      "")

                ' Drives.Size and Drives.Free are stored in MB, so /1024 gives GB and /1024/1024
                ' gives TB.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Letter",
                                                      "Computer.Drives.Letter",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.Letter",
                                                      "The drive's assigned letter or partition path",
                                                      "")

                ' 'UKNFS' becomes 'Unknown'. Other names ending in FS, except NTFS, have 'FS'
                ' removed, so 'CDFS' gives 'CD', and all other names pass through. REPLACE removes
                ' every 'FS' in the name, not only the one at the end.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.FileSystem",
                                                      "Computer.Drives.FileSystem",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "IF(Drives.FileSystem <> 'UKNFS', IF(RIGHT(Drives.FileSystem, 2) = 'FS' AND Drives.FileSystem <> 'NTFS', REPLACE(Drives.FileSystem, 'FS', ''), Drives.FileSystem), 'Unknown')",
                                                      "The drive's file system format",
                                                      "")

                ' FLOOR keeps whole GB: 476940 MB / 1024 = 465.76, which gives 465.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Size.GB",
                                                      "Computer.Drives.Size.GB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "FLOOR(Drives.Size/1024)",
                                                      "The drive's storage size (to whole GB)",
                                                      "")

                ' MB is divided by 1024 twice, so 3815447 MB gives 3.64, which FLOOR makes 3.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Size.TB",
                                                      "Computer.Drives.Size.TB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "FLOOR(Drives.Size/1024/1024)",
                                                      "the drive's storage size (to whole TB)",
                                                      "")

                ' No rounding is applied, so 1536 MB used gives 1.5.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Used.GB",
                                                      "Computer.Drives.Used.GB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "(Drives.Size-Drives.Free)/1024",
                                                      "The drive's used space (in GB)",
                                                      "")

                ' A Size of 0 makes the division NULL, and IFNULL turns that into 0. Size 100000
                ' with Free 25000 gives 75.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Used.Percent",
                                                      "Computer.Drives.Used.Percent",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "IFNULL(ROUND((Drives.Size-Drives.Free)/Drives.Size*100,0),0)",
                                                      "The drive's used space (as a percent of its total size)",
                                                      "")

                ' There is no FLOOR, so 1572864 MB used gives 1.5.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Used.TB",
                                                      "Computer.Drives.Used.TB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "(Drives.Size-Drives.Free)/1024/1024",
                                                      "The drive's used space (in TB)",
                                                      "")

                ' Not rounded, so 25600 MB free gives 25.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Free.GB",
                                                      "Computer.Drives.Free.GB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.Free/1024",
                                                      "The drive's free space (in GB)",
                                                      "")

                ' A zero size is handled as in Used.Percent. Size 100000 with Free 25000 gives 25,
                ' so the two percentages add up to 100 before rounding.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Free.Percent",
                                                      "Computer.Drives.Free.Percent",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "IFNULL(ROUND(Drives.Free/Drives.Size*100,0),0)",
                                                      "The drive's free space (as a percent of its total size)",
                                                      "")

                ' Free space in TB, not rounded.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Free.TB",
                                                      "Computer.Drives.Free.TB",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.Free/1024/1024",
                                                      "The drive's free space (in TB)",
                                                      "")

                ' Drives.Model is also the text that the Type entry searches for 'usb'.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Model",
                                                      "Computer.Drives.Model",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.Model",
                                                      "The drive's physical model",
                                                      "")

                ' The drive is classified first by the text before the first ':' in SmartStatus:
                ' CD or DVD gives 3, USB gives 2, and IDE or SCSI gives 1. With no ':', INSTR
                ' returns 0 and LEFT(..., -1) returns '', so the file system decides. A listed
                ' file system gives 1, or 2 when the model contains 'usb', and anything else gives
                ' 4. NTFS with no colon and the model 'Generic USB Disk' gives 2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.Type",
                                                      "Computer.Drives.Type",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                      "FKVP:1|Internal Drive||2|External Drive||3|Optical||4|Unknown",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "CASE WHEN LEFT(Drives.SmartStatus, INSTR(Drives.SmartStatus, ':')-1) IN('CD', 'DVD') THEN 3 WHEN LEFT(Drives.SmartStatus, INSTR(Drives.SmartStatus, ':')-1) = 'USB' THEN 2 WHEN LEFT(Drives.SmartStatus, INSTR(Drives.SmartStatus, ':')-1) IN('IDE', 'SCSI') THEN 1 WHEN Drives.FileSystem IN('NTFS', 'FAT32', 'FAT', 'HFS', 'ext2', 'ext3', 'ext4', 'btrfs', 'jfs', 'xfs', 'reiser4', 'reiserfs') THEN IF(INSTR(LOWER(Drives.Model), 'usb')>0, 2, 1) ELSE 4 END",
                                                      "The drive's type (Internal, External, Optical, or Unknown)",
                                                      "")

                ' NOT turns Missing into the present flag. A null Missing stays null.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.IsPresent",
                                                      "Computer.Drives.IsPresent",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "NOT Drives.Missing",
                                                      "True if the drive is present",
                                                      "")

                ' Volume name for each drive row.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.VolumeName",
                                                      "Computer.Drives.VolumeName",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.VolumeName",
                                                      "The drive's volume name",
                                                      "")

                ' Drives.SSD is used directly as the boolean. GetAllInventoryDrives reads the same
                ' column with Field(Of Boolean).
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.IsSSD",
                                                      "Computer.Drives.IsSSD",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.SSD",
                                                      "True if the drive is a solid-state drive.",
                                                      "")

                ' Drives.INTERNAL is also the column the InternalDriveSize entries filter with
                ' internal = 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Drives.IsInternal",
                                                      "Computer.Drives.IsInternal",
                                                      "Drives",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "Drives|Drives.ComputerId=Computers.ComputerId",
                                                      "Drives.INTERNAL",
                                                      "True if the drive is stored internally",
                                                      "")

                ' Bit 2048 of Flags. A Flags value of 6144 (4096 + 2048) sets this entry and
                ' IsVirtualHost together.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.IsVirtual",
                                                      "Computer.Hardware.IsVirtual",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 2048) <> 0, 1, 0)",
                                                      "True if the computer is a virtual machine.",
                                                      "")

                ' Bit 1 of Flags, so any odd Flags value sets it.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsInFasTalk",
                                                      "Computer.EvvaLin.IsInFasTalk",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 1) <> 0, 1, 0)",
                                                      "True if the computer is in FasTalk with the EvvaLin server",
                                                      "")

                ' Bit 1024 of Flags. A value of 1025 sets this entry and the bit-1 entry.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.IsRebootPending",
                                                      "Computer.OS.IsRebootPending",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 1024) <> 0, 1, 0)",
                                                      "True if the computer's OS is pending a reboot",
                                                      "")

                ' This entry reads Computers.flags although it sits under the Processes node, and
                ' it has no join.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processes.IsInLockdown",
                                                      "Computer.Processes.IsInLockdown",
                                                      "Processes",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 4) <> 0, 1, 0)",
                                                      "True if one or more of the computer's processes has been locked down.",
                                                      "")

                ' Bit 64 of Flags. A value of 192 (128 + 64) sets this entry and the bit-128
                ' entry.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsLocalAccount",
                                                      "Computer.EvvaLin.IsLocalAccount",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 64) <> 0, 1, 0)",
                                                      "True if thecomputer's remote agent is running under the Local System user account.",
                                                      "")

                ' Bit 16384 of Flags, the highest Flags bit tested.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsTunnelingAvailable",
                                                      "Computer.EvvaLin.IsTunnelingAvailable",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 16384) <> 0, 1, 0)",
                                                      "True if one or more tunnel is available for a remote connection to the computer",
                                                      "")

                ' Bit 4096 of Flags, the bit paired with 2048 in the IsVirtual example.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.IsVirtualHost",
                                                      "Computer.Hardware.IsVirtualHost",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF((Computers.flags & 4096) <> 0, 1, 0)",
                                                      "True if the computer is a host to one or more virtual machines",
                                                      "")

                ' ProbeConfig is joined through ProbeId, which is matched against the computer's
                ' id.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsProbePushEnabled",
                                                      "Computer.EvvaLin.IsProbePushEnabled",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "ProbeConfig|ProbeConfig.ProbeId=Computers.ComputerId",
                                                      "ProbeConfig.EvvaLinPush",
                                                      "True if the probe computer is configued to push EvvaLin installations to discovered computers.",
                                                      "")

                ' MySQL binds & tighter than <>, so this reads as (FeatureFlags & 2) <> 0. The
                ' FeatureFlags bits tested here are 2, 4 and 16.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.IsIntelAMT",
                                                      "Computer.Bios.IsIntelAMT",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      String.Format("IF(Computers.FeatureFlags & {0} <> 0, 1, 0)", 2),
                                                      "True if the computer supports Intel AMT",
                                                      "")

                ' String.Format gives 'IF(Computers.FeatureFlags & 16 <> 0, 1, 0)'. A FeatureFlags
                ' value of 18 sets this entry and the bit-2 entry.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.IsIntelVPro",
                                                      "Computer.Bios.IsIntelVPro",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      String.Format("IF(Computers.FeatureFlags & {0} <> 0, 1, 0)", 16),
                                                      "True if the computer supports Intel vPro",
                                                      "")

                ' Bit 4 of FeatureFlags. A value of 20 sets this entry and the bit-16 entry.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.IsHPiLO",
                                                      "Computer.Bios.IsHPiLO",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      String.Format("IF(Computers.FeatureFlags & {0} <> 0, 1, 0)", 4),
                                                      "True if the computer supports HP iLO",
                                                      "")

                ' This uses the same 15-minute window as Computer.OS.UptimeStatus, so IsOnline is
                ' 1 exactly when that status is 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.IsOnline",
                                                      "Computer.EvvaLin.IsOnline",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                      "",
                                                      "",
                                                      "IF(Computers.Uptime >= 0 AND DATE_ADD(Computers.LastContact, INTERVAL 15 MINUTE) > NOW(), 1, 0)",
                                                      "True if the computer is running and has been contacted in the last 15 minutes by the EvvaLin server",
                                                      "")

                ' The shared select reads this column as ib.Portable. Here a computer with no BIOS
                ' inventory row gives NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                     "Computer.Hardware.IsPortable",
                                                     "Computer.Hardware.IsPortable",
                                                     "",
                                                     EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean,
                                                     "",
                                                     "Inv_Bios|Inv_Bios.ComputerId=Computers.ComputerId",
                                                     "Inv_Bios.Portable",
                                                     "True if the computer is a laptop/portable device",
                                                     "")

                ' Uses the inventory OS name and falls back to Computers.OS when that name is
                ' null. A name containing 'windows' gives 1 and 'darwin' gives 2. Anything else
                ' gives 3, including when both names are null.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                     "Computer.OS.Type",
                                                     "Computer.OS.Type",
                                                     "",
                                                     EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality,
                                                     "FKVP:1|Windows||2|Apple||3|Linux",
                                                     "inv_operatingsystem|inv_operatingsystem.ComputerId=Computers.ComputerId",
                                                     "IF(INSTR(IFNULL(inv_operatingsystem.Name, Computers.OS), 'windows')>0, 1, IF(INSTR(IFNULL(inv_operatingsystem.Name, Computers.OS), 'darwin') >0, 2, 3))",
                                                     "Type of Operating system (Windows, Apple, or Linux).",
                                                     "")

                ' Whole months only. A null VirusDefs gives NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.DefinitionFileAge.Months",
                                                      "Computer.Antivirus.DefinitionFileAge.Months",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MONTH, Computers.VirusDefs, NOW())",
                                                      "How many whole months since the antivirus software's definition files were last updated.",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' Whole weeks since VirusDefs, so definitions updated 20 days ago give 2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Antivirus.DefinitionFileAge.Weeks",
                                                      "Computer.Antivirus.DefinitionFileAge.Weeks",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(WEEK, Computers.VirusDefs, NOW())",
                                                      "How many whole weeks since the antivirus software's definition files were last updated.",
                                                      "Computer.Antivirus.IsInstalled is True.")

                ' Software.Size is in bytes, so 157286400 gives 0.15 GB here, 150.0 MB and 153600
                ' KB in the entries below.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Size.GB",
                                                      "Computer.Applications.Size.GB",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "IFNULL(ROUND(Software.Size / 1073741824,2),0)",
                                                      "Size of the software, rounded to 1/100 Gigabytes.",
                                                      "")

                ' Rounded to whole KB, so 1535 bytes gives 1 and 1600 gives 2. A null size gives
                ' 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Size.KB",
                                                      "Computer.Applications.Size.KB",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "IFNULL(ROUND(Software.Size / 1024, 0),0)",
                                                      "Size of the software rounded to Kilobytes.",
                                                      "")

                ' Rounded to one decimal place, so 1572864 bytes gives 1.5 and 1048576 gives 1.0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Applications.Size.MB",
                                                      "Computer.Applications.Size.MB",
                                                      "Applications",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "Software|Software.ComputerId = Computers.ComputerId",
                                                      "IFNULL(ROUND(Software.Size / 1048576,1),0)",
                                                      "Size of the software, rounded to Megabytes.",
                                                      "")

                ' Whole months since AssetDate, so a tag set 10 days ago gives 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.TagAge.Months",
                                                      "Computer.Asset.TagAge.Months",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MONTH, Computers.AssetDate, NOW())",
                                                      "How old the asset tag is in whole months.",
                                                      "")

                ' Whole weeks since AssetDate, so 15 days gives 2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Asset.TagAge.Weeks",
                                                      "Computer.Asset.TagAge.Weeks",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(WEEK, Computers.AssetDate, NOW())",
                                                      "How old the asset tag is in whole weeks.",
                                                      "")

                ' Uses the same month/day/year text parse as Computer.Bios.StartDate, so
                ' unparseable text gives a NULL age.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.StartAge.Days",
                                                      "Computer.Bios.StartAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "DATEDIFF(NOW(), STR_TO_DATE(inv_bios.BIOSDate, '%m/%d/%Y'))",
                                                      "BIOS Install Date in whole days",
                                                      "")

                ' Whole months from the parsed BIOS date. Text that the %m/%d/%Y parse rejects
                ' gives NULL.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.StartAge.Months",
                                                      "Computer.Bios.StartAge.Months",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "TIMESTAMPDIFF(MONTH, STR_TO_DATE(inv_bios.BIOSDate, '%m/%d/%Y'), NOW())",
                                                      "BIOS Install Date in whole months",
                                                      "")

                ' Whole weeks from the same parsed BIOS date.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.StartAge.Weeks",
                                                      "Computer.Bios.StartAge.Weeks",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_bios|inv_bios.ComputerId = Computers.ComputerId",
                                                      "TIMESTAMPDIFF(WEEK, STR_TO_DATE(inv_bios.BIOSDate, '%m/%d/%Y'), NOW())",
                                                      "BIOS Install Date in whole weeks",
                                                      "")

                ' Computers.BiosVer, which AddQuickSetData writes. The SMBIOS version is a
                ' separate inv_bios column.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Bios.Version",
                                                      "Computer.Bios.Version",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "",
                                                      "Computers.BiosVer",
                                                      "BIOS Version.",
                                                      "")

                ' Sums only drives with Missing = 0 and internal = 1, in MB. Drives of 500000 and
                ' 250000 MB give 732 GB after FLOOR and 0 TB. With no such drives, IFNULL gives 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.InternalDriveSize.GB",
                                                      "Computer.Hardware.InternalDriveSize.GB",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL(FLOOR((SELECT SUM(Drives.Size) FROM drives WHERE drives.computerid = Computers.Computerid AND drives.Missing = 0 AND drives.internal =1)/1024),0)",
                                                      "Total internal drive size in whole Gigabytes.",
                                                      "")

                ' The same filtered SUM as the GB entry, without division, so drives of 500000 and
                ' 250000 MB give 750000.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.InternalDriveSize.MB",
                                                      "Computer.Hardware.InternalDriveSize.MB",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL((SELECT SUM(Drives.Size) FROM drives WHERE drives.computerid = Computers.Computerid AND drives.Missing = 0 AND drives.internal =1),0)",
                                                      "Total internal drive size in Megabytes.",
                                                      "")

                ' Divides once by 1048576 (1024 × 1024), so 2000000 MB gives 1.907, which FLOOR
                ' makes 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.InternalDriveSize.TB",
                                                      "Computer.Hardware.InternalDriveSize.TB",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL(FLOOR((SELECT SUM(Drives.Size) FROM drives WHERE drives.computerid = Computers.Computerid AND drives.Missing = 0 AND drives.internal =1)/1048576),0)",
                                                      "Total internal drive size in whole Terabytes.",
                                                      "")

                ' MIN(Speed)/1000 is rounded to two places, so 2592 gives 2.59. With no processor
                ' rows IFNULL gives 0, where the Mhz entry gives NULL. Neither entry filters on
                ' Enabled.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Hardware.ProcessorSpeed.Ghz",
                                                      "Computer.Hardware.ProcessorSpeed.Ghz",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "IFNULL(ROUND((SELECT MIN(Speed)/1000 FROM Inv_processor WHERE inv_processor.computerid = Computers.Computerid),2),0)",
                                                      "Processor speed for the computer in GHz.",
                                                      "")

                ' DATEDIFF counts date boundaries, so a contact at 23:59 yesterday gives 1 day,
                ' while the Hours entry below may give 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.LastContactAge.Days",
                                                      "Computer.EvvaLin.LastContactAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "DATEDIFF(NOW(), Computers.LastContact)",
                                                      "Number of whole days since the computer communicated with the EvvaLin server.",
                                                      "")

                ' Whole hours only, so 119 minutes gives 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.LastContactAge.Hours",
                                                      "Computer.EvvaLin.LastContactAge.Hours",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(HOUR, Computers.LastContact, NOW())",
                                                      "Number of whole hours since the computer communicated with the EvvaLin server.",
                                                      "")

                ' Whole minutes since LastContact. The online test's 15-minute window corresponds
                ' to a value below 15 here.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.EvvaLin.LastContactAge.Minutes",
                                                      "Computer.EvvaLin.LastContactAge.Minutes",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MINUTE, Computers.LastContact, NOW())",
                                                      "Number of whole minutes since the computer communicated with the EvvaLin Server.",
                                                      "")

                ' FLOOR to whole GB, so 1536 MB gives 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.MemorySlots.Size.GB",
                                                      "Computer.MemorySlots.Size.GB",
                                                      "MemorySlots",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_memoryslots|inv_memoryslots.ComputerId = Computers.ComputerId",
                                                      "FLOOR(inv_memoryslots.Size/1024)",
                                                      "Total amount of memory available on memory module in whole GB",
                                                      "")

                ' Uptime is in minutes, and subtracting it from NOW() gives the start time. Uptime
                ' 1500 gives 1 day and 25 hours. A negative Uptime is a status code (see
                ' Computer.OS.UptimeStatus), so these ages only have meaning when Uptime >= 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeAge.Days",
                                                      "Computer.OS.UptimeAge.Days",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(DAY, DATE_ADD(NOW(), INTERVAL -(Computers.Uptime) MINUTE), NOW())",
                                                      "Time computer has been on in whole days.",
                                                      "")

                ' Whole hours, so Uptime 90 gives 1.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeAge.Hours",
                                                      "Computer.OS.UptimeAge.Hours",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(HOUR, DATE_ADD(NOW(), INTERVAL -(Computers.Uptime) MINUTE), NOW())",
                                                      "Time computer has been on in whole hours.",
                                                      "")

                ' For non-negative values this returns Uptime itself, because the start time is
                ' exactly Uptime minutes before now.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeAge.Minutes",
                                                      "Computer.OS.UptimeAge.Minutes",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MINUTE, DATE_ADD(NOW(), INTERVAL -(Computers.Uptime) MINUTE), NOW())",
                                                      "Time computer has been on in whole minutes.",
                                                      "")
                ' Whole months between the computed start time and now.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeAge.Months",
                                                      "Computer.OS.UptimeAge.Months",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(MONTH, DATE_ADD(NOW(), INTERVAL -(Computers.Uptime) MINUTE), NOW())",
                                                      "Time computer has been on in whole months.",
                                                      "")

                ' Uptime 20160 minutes, which is 14 days, gives 2.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.UptimeAge.Weeks",
                                                      "Computer.OS.UptimeAge.Weeks",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "",
                                                      "TIMESTAMPDIFF(WEEK, DATE_ADD(NOW(), INTERVAL -(Computers.Uptime) MINUTE), NOW())",
                                                      "Time computer has been on in whole weeks.",
                                                      "")

                ' The cache size is in KB, so FLOOR(/1024) gives whole MB: 1536 KB is 1 MB and 512
                ' KB is 0.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L1Cache.MB",
                                                      "Computer.Processors.L1Cache.MB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "FLOOR(inv_processor.L1Cache/1024)",
                                                      "Size in whole Megabytes of the Level 1 processor cache. A Level 1 cache is an small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' L2Cache 4096 KB gives 4.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L2Cache.MB",
                                                      "Computer.Processors.L2Cache.MB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "FLOOR(inv_processor.L2Cache/1024)",
                                                      "Size in whole Megabytes of the Level 2 processor cache. Level 2 cache is a small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' L3Cache 12288 KB gives 12.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.Processors.L3Cache.MB",
                                                      "Computer.Processors.L3Cache.MB",
                                                      "Processors",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber,
                                                      "",
                                                      "inv_processor|inv_processor.ComputerId = Computers.ComputerId AND inv_processor.Enabled = 1",
                                                      "FLOOR(inv_processor.L3Cache/1024)",
                                                      "Size in whole Megabytes of the Level 3 processor cache. Level 3 cache is a small memory area that has a faster access time than the main RAM memory.",
                                                      "")

                ' This is the only fixed entry whose display text differs from its key.
                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                      "Computer.OS.DotNetVersion",
                                                      "Computer.OS.NET Version",
                                                      "",
                                                      EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                      "",
                                                      "inv_operatingsystem|inv_operatingsystem.ComputerId = Computers.ComputerId",
                                                      "inv_operatingsystem.NET_Version",
                                                      "Latest version of .NET installed on the system.",
                                                      "")

                ' The EDF entries need the database. Without a repository, only the fixed entries
                ' and the client and location entries are added.
                If _sqlRepository IsNot Nothing Then
                    ' Add in the dynamic EDFs
                    sqlStatement = "SELECT LTGuid,Name,Section,Fill,FType,UnEditable FROM ExtraField WHERE FORM= 1"
                    ' Columns are read by position: 0 LTGuid, 1 Name, 2 Section, 3 Fill, 4 FType,
                    ' 5 UnEditable.
                    Using dataSetForEdf As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                        ' An empty ExtraField result adds no extra-field entries, and the client
                        ' and location merge below still runs.
                        If SqlHelper.IsDataSetPopulated(dataSetForEdf) Then
                            ' Each ExtraField row adds one lookup entry.
                            For Each row As DataRow In dataSetForEdf.Tables(0).Rows
                                ' The display text is Computer.Extra Data Field.<Section>.<Name>,
                                ' with Default used when Section is empty.
                                If row.Item(2).ToString.Length > 0 Then
                                    ' Section Hardware with Name Rack gives the display text
                                    ' Computer.Extra Data Field.Hardware.Rack. Here newKey holds
                                    ' display text, not the dictionary key.
                                    newKey = "Computer.Extra Data Field." + row.Item(2).ToString + "." + row.Item(1).ToString
                                Else
                                    ' A null Section also lands here, because ToString of a null
                                    ' cell is empty.
                                    newKey = "Computer.Extra Data Field.Default." + row.Item(1).ToString
                                End If

                                ' These are reset for each row so that one field's list does not
                                ' carry over into the next.
                                valueSelectStatement = ""
                                ' Help text is set only when Fill contains '|'.
                                helpText = ""
                                valueJoinList = ""
                                valueWhereList = ""

                                ' Reset so that one row's type cannot carry over to the next.
                                ' Every Case branch assigns it again.
                                evvaLinDataType = Nothing
                                ' FType 1 is boolean. FType 2 is text with a value list built from
                                ' Fill, and 0 or any other code is plain text.
                                Select Case row.Item(4).ToString
                                    ' FType is compared as text, so a null FType gives '' and goes
                                    ' to Case Else.
                                    Case "0"
                                        evvaLinDataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText

                                    ' FType 1 fields get no value list, even when Fill holds
                                    ' choices.
                                    Case "1"
                                        evvaLinDataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean

                                    ' Only FType 2 parses Fill for choices.
                                    Case "2"
                                        evvaLinDataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                        ' Cleared before parsing, and both branches below assign
                                        ' it.
                                        columnListArray = Nothing
                                        ' Only the part of Fill before the first '|' holds the
                                        ' choices, separated by '~'.
                                        If row.Item(3).ToString.Contains("|") Then
                                            ' Fill 'Yes~No|Pick one' keeps 'Yes~No' and gives the
                                            ' choices Yes and No.
                                            columnListArray = row.Item(3).ToString.Split("|"c)(0).Split("~"c)
                                        Else
                                            ' Fill without '|' is split whole, so 'Red~Green~Blue'
                                            ' gives three choices.
                                            columnListArray = row.Item(3).ToString.Split("~"c)
                                        End If

                                        ' A single choice with no '~' gives no value list.
                                        If columnListArray.Length > 1 Then
                                            ' A non-empty first item means a literal list. An
                                            ' empty first item, as in Fill '~SELECT ...', means
                                            ' the second item is a query.
                                            If columnListArray(0).Length > 0 Then
                                                ' Value list
                                                For i As Integer = 0 To columnListArray.Length - 1
                                                    ' Each choice becomes key|text with the same word
                                                    ' twice. Joined with ||, Fill 'Red~Green' gives
                                                    ' 'Red|Red||Green|Green'.
                                                    columnListArray(i) += String.Format("|{0}", columnListArray(i))
                                                Next
                                                ' UnEditable = 1 adds the F prefix, giving FKVP:
                                                ' instead of KVP: and FMYSQL: instead of MYSQL:.
                                                valueSelectStatement = String.Format("{0}KVP:{1}", If(row.Item(5).ToString = "1", "F", ""), String.Join("||", columnListArray))
                                            Else
                                                ' MySql
                                                valueSelectStatement = String.Format("{0}MYSQL:{1}", If(row.Item(5).ToString = "1", "F", ""), columnListArray(1))
                                            End If
                                        End If

                                    Case Else
                                        ' Unknown FType codes become text with no value list.
                                        evvaLinDataType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                End Select

                                ' The text after the first '|' in Fill, when there is any, is
                                ' passed along as well. Any later '|' parts are ignored.
                                columnListArray = row.Item(3).ToString.Split("|"c)
                                ' This split runs for every FType, so a boolean field whose Fill
                                ' is 'x|Help' also gets the help text 'Help'.
                                If columnListArray.Count > 1 Then
                                    ' Only the second part is used, so 'a|b|c' gives 'b'.
                                    helpText = columnListArray(1)
                                End If

                                ' The key is Computer.Edf.<LTGuid>, matching
                                ' GetDynamicFieldMapNames. Section and Name form only the display
                                ' text.
                                ManagedSqlHelpers.AddModelInformation(_computerObjectModelLookup,
                                                                      "Computer.Edf." + row.Item(0).ToString,
                                                                      newKey,
                                                                      "",
                                                                      evvaLinDataType,
                                                                      valueSelectStatement,
                                                                      valueJoinList,
                                                                      valueWhereList,
                                                                      helpText,
                                                                      "")
                            Next
                        End If
                    End Using
                End If
                ' Get additional items from related entities
                relatedLookup = CType(_context.Clients(), ManagedSqlClientRepository).GetObjectModelLookupInformation(doRefresh)
                ' The client entries are re-rooted under Computer., so a client key K becomes
                ' Computer.K. The CType above requires _context.Clients() to be a
                ' ManagedSqlClientRepository, and any other type throws InvalidCastException.
                For Each keyEntry As String In relatedLookup.Keys
                    objModInfo = New EvvaLinObjectModelInformation
                    objModInfo = CType(relatedLookup(keyEntry).Clone(), EvvaLinObjectModelInformation)
                    ' The key is built from the entry's ObjectModelKey, while the dictionary slot
                    ' below uses keyEntry. The two agree only when the client lookup's keys equal
                    ' its entries' ObjectModelKey.
                    newKey = "Computer." + objModInfo.ObjectModelKey
                    ' The display text gets the same Computer. prefix.
                    newText = "Computer." + objModInfo.ObjectModelText
                    newCollectionNodes = objModInfo.CollectionNodes
                    ' The source prefix is added only to a non-empty collection node, so node X
                    ' becomes Client.X and an empty node stays empty.
                    If newCollectionNodes.Length > 0 Then
                        ' A client node Contacts becomes Client.Contacts.
                        newCollectionNodes = "Client." + newCollectionNodes
                    End If
                    objModInfo.ObjectModelKey = newKey
                    objModInfo.ObjectModelText = newText
                    ' The rewritten key, text and node are set on the clone only.
                    objModInfo.CollectionNodes = newCollectionNodes

                    ' Indexer assignment replaces an existing entry with the same key instead of
                    ' throwing, so a colliding client entry wins over a computer entry.
                    _computerObjectModelLookup("Computer." + keyEntry) = objModInfo
                Next

                ' The same re-rooting is applied to location entries, with Location. added to
                ' collection nodes. _context.Locations() must be a ManagedSqlLocationRepository.
                ' Location entries replace any earlier entry that has the same key.
                relatedLookup = CType(_context.Locations(), ManagedSqlLocationRepository).GetObjectModelLookupInformation(doRefresh)
                ' keyEntry, not the rewritten ObjectModelKey, decides the slot in the computer
                ' lookup, as in the client loop.
                For Each keyEntry As String In relatedLookup.Keys
                    objModInfo = New EvvaLinObjectModelInformation
                    objModInfo = CType(relatedLookup(keyEntry).Clone(), EvvaLinObjectModelInformation)
                    newKey = "Computer." + objModInfo.ObjectModelKey
                    newText = "Computer." + objModInfo.ObjectModelText
                    newCollectionNodes = objModInfo.CollectionNodes
                    If newCollectionNodes.Length > 0 Then
                        ' A location node Rooms becomes Location.Rooms, and an empty node stays
                        ' empty.
                        newCollectionNodes = "Location." + newCollectionNodes
                    End If
                    objModInfo.ObjectModelKey = newKey
                    objModInfo.ObjectModelText = newText
                    objModInfo.CollectionNodes = newCollectionNodes

                    ' The entry is assigned through the indexer, so a key clash replaces the old
                    ' entry instead of throwing.
                    _computerObjectModelLookup("Computer." + keyEntry) = objModInfo
                Next
            End With
        End If

        ' When the rebuild was skipped, this is the same instance that an earlier call returned.
        Return _computerObjectModelLookup
    End Function
#End Region

#Region "Async save methods."

    ''' <summary>
    ''' Same as Create, but through the async repository. It throws when the instance was built
    ''' without one.
    ''' </summary>
    Public Async Function CreateAsync(argComputer As IManagedComputer) As Task(Of Integer) Implements IManagedRepositoryAsync(Of IManagedComputer).CreateAsync
        ' Checked before any SQL is built, so an instance without the async repository leaves
        ' argComputer unchanged.
        If _sqlRepositoryAsync Is Nothing Then
            ' A plain Exception is thrown, so callers cannot catch a narrower type for this case.
            Throw New Exception("ManagedSqlComputerRepository must be constructed with an IManagedSqlRepostoryAsync parameter to use this method.")
        End If

        ' The column set and the INSERT are built exactly as in Create.
        Dim helper As New SqlHelper("Computers")

        AddQuickSetData(helper, argComputer)

        ' ComputerId is assigned only after the await completes. If the insert throws, the old id
        ' stays on argComputer.
        argComputer.ComputerId = Await _sqlRepositoryAsync.ExecuteInsertGetIdentifierAsync(helper.BuildQuickInsertSqlStatment(False, False))

        Return argComputer.ComputerId
    End Function

    ''' <summary>
    ''' Same as Update, but through the async repository. It throws when the instance was built
    ''' without one.
    ''' </summary>
    Public Async Function UpdateAsync(entity As IManagedComputer) As Task(Of Integer) Implements IManagedRepositoryAsync(Of IManagedComputer).UpdateAsync
        ' The same guard as in CreateAsync, checked before any SQL is built.
        If _sqlRepositoryAsync Is Nothing Then
            Throw New Exception("ManagedSqlComputerRepository must be constructed with an IManagedSqlRepostoryAsync parameter to use this method.")
        End If

        Dim helper As New SqlHelper("Computers")
        helper.AddQuickWhereData("ComputerId", entity.ComputerId, SqlHelper.ColumnTypes.SqlInteger)

        ' Every AddQuickSetData column is overwritten, as in Update.
        AddQuickSetData(helper, entity)

        ' The awaited result is returned unchanged.
        Return Await _sqlRepositoryAsync.ExecuteInsertGetIdentifierAsync(helper.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' Same as Delete, but through the async repository. It throws when the instance was built
    ''' without one.
    ''' </summary>
    Public Async Function DeleteAsync(entity As IManagedComputer) As Task(Of Integer) Implements IManagedRepositoryAsync(Of IManagedComputer).DeleteAsync
        ' The same guard as in the other Async methods.
        If _sqlRepositoryAsync Is Nothing Then
            Throw New Exception("ManagedSqlComputerRepository must be constructed with an IManagedSqlRepostoryAsync parameter to use this method.")
        End If

        Dim deleteHelper As New SqlHelper("Computers")
        ' ComputerId is the only condition, as in Delete.
        deleteHelper.AddQuickWhereData("ComputerId", entity.ComputerId, SqlHelper.ColumnTypes.SqlInteger)

        Return Await _sqlRepositoryAsync.ExecuteInsertGetIdentifierAsync(deleteHelper.BuildQuickDeleteSqlStatment(False))
    End Function

    ''' <summary>
    ''' Async form of GetAll that uses the same shared select and row mapping.
    ''' </summary>
    Public Async Function GetAllAsync() As Task(Of IList(Of IManagedComputer)) Implements IManagedRepositoryAsync(Of IManagedComputer).GetAllAsync
        ' The same guard as in the other Async methods.
        If _sqlRepositoryAsync Is Nothing Then
            Throw New Exception("ManagedSqlComputerRepository must be constructed with an IManagedSqlRepostoryAsync parameter to use this method.")
        End If

        Dim sqlStatement As String
        Dim computerList As IList(Of IManagedComputer) = New List(Of IManagedComputer)

        sqlStatement = GetComputerSelectStatement()

        ' Only the retrieval is awaited. Mapping the rows then runs synchronously.
        Using dataSet As DataSet = Await _sqlRepositoryAsync.RetrieveDataSetAsync(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim computer As New ManagedComputer()
                    ' ComputerId is set from the row before mapping, as in GetAll.
                    computer.ComputerId = row("ComputerId")

                    GetSettableDataFromDataRow(row, computer)

                    computerList.Add(computer)
                Next
            End If
        End Using

        Return computerList
    End Function
#End Region
End Class
