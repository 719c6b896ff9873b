''' <summary>
''' Reads network device records from the NetworkDevices table and maps each row onto a
''' ManagedNetworkDevice. It also builds a cached dictionary that describes, for each object-model
''' key, the SQL expression, joins, value lists and description behind a network device property.
''' Every query is turned into a SQL string, either through SqlHelper or by String.Format, and run
''' through the injected repository's RetrieveDataSet; rows are then mapped by
''' GetNetworkDeviceFromRow or GetSettableDataFromDataRow. GetColumnPreviewData returns one sample
''' value for a column or an extra-field name, taken from a given device or from a random row. The
''' lookup dictionary is kept in a field and rebuilt only when it is missing, empty or a refresh is
''' asked for; the rebuild also merges in the client and location lookups reached through the
''' context.
''' </summary>
Public Class ManagedSqlNetworkDeviceRepository
    Implements IManagedNetworkDeviceRepository

#Region " Private Members "

    ''' <summary>
    ''' Runs every SQL string this class builds. It is assigned only in the constructor, and no
    ''' method checks it for Nothing, so a missing repository fails on the first query.
    ''' </summary>
    Private _sqlRepository As IManagedSqlRepository

    ''' <summary>
    ''' Used only while the lookup dictionary is being rebuilt, to reach the client and location
    ''' repositories. Its Clients() and Locations() results are DirectCast to the concrete SQL
    ''' repository types, so any other implementation throws InvalidCastException there.
    ''' </summary>
    Private _context As IContext

    ''' <summary>
    ''' Cache for GetObjectModelLookupInformation. It stays Nothing until the first call, and is
    ''' rebuilt when it is Nothing, when it is empty or when doRefresh is True. Callers receive this
    ''' same instance, so a change a caller makes to the returned dictionary changes the cache.
    ''' </summary>
    Private _networkDeviceObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Both arguments are ByRef, but the constructor only copies them into fields and never
    ''' reassigns them, so the caller's variables are left as they were.
    ''' </summary>
    Public Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argDb
        _context = context
    End Sub

#End Region

#Region " Public Interface Implementations "

    Public Function Create(entity As IManagedNetworkDevice) As Integer Implements IManagedRepository(Of IManagedNetworkDevice).Create

        Return -1
    End Function

    Public Function Delete(entity As IManagedNetworkDevice) As Integer Implements IManagedRepository(Of IManagedNetworkDevice).Delete

        Return -1
    End Function

    ''' <summary>
    ''' Returns every device, with no filter. The result is an empty list, never Nothing, when the
    ''' query yields no DataSet or no tables.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedNetworkDevice) Implements IManagedRepository(Of IManagedNetworkDevice).GetAll
        Dim networkDevices = New List(Of IManagedNetworkDevice)

        ' The helper is created for the NetworkDevices table. BuildSelectStatement then registers
        ' the columns that the quick select asks for.
        Dim sqlHelper As New SqlHelper("NetworkDevices")
        BuildSelectStatement(sqlHelper)
        ' Using disposes the DataSet after mapping. Here only a missing DataSet or a DataSet
        ' without tables returns early; a table with zero rows just skips the loop and also gives
        ' an empty list.
        Using dSet = _sqlRepository.RetrieveDataSet(sqlHelper.BuildQuickSelectStatmenet)
            If dSet Is Nothing OrElse dSet.Tables.Count <= 0 Then
                Return networkDevices
            End If
            ' Uses the strict mapper. Each column it reads must be present in the table, which
            ' holds because BuildSelectStatement registered the same names.
            For Each dataRow As DataRow In dSet.Tables(0).Rows
                networkDevices.Add(GetNetworkDeviceFromRow(dataRow))
            Next
        End Using

        Return networkDevices
    End Function

    Public Function Update(entity As IManagedNetworkDevice) As Integer Implements IManagedRepository(Of IManagedNetworkDevice).Update

        Return -1
    End Function

    ''' <summary>
    ''' Returns the devices whose LocationId equals the argument, or an empty list when the helper
    ''' reports that the DataSet has no usable data.
    ''' </summary>
    Public Function GetAllByLocationId(argLocationID As Integer) As IList(Of IManagedNetworkDevice) _
        Implements IManagedNetworkDeviceRepository.GetAllByLocationId

        Dim deviceList As New List(Of IManagedNetworkDevice)

        ' The where clause is formatted straight from the integer. For argLocationID 7 it reads
        ' `LocationId` = 7. The column list is the same set that BuildSelectStatement registers,
        ' so the lenient mapper below finds every column it looks for.
        Dim sqlStatement As String = SqlHelper.BuildSelectStatement(
            "NetworkDevices",
            String.Format("`{0}` = {1}", "LocationId", argLocationID),
            "DeviceId",
            "Name",
            "LocationId",
            "AssetDate",
            "MAC",
            "LastContact",
            "IPAddress",
            "OS",
            "DeviceType",
            "ManufacturerName",
            "Sync",
            "ModelName",
            "OpenPorts"
        )

        Using dSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            ' IsDataSetPopulated decides whether there is anything to map. When there is not, the
            ' list goes back empty rather than Nothing.
            If Not SqlHelper.IsDataSetPopulated(dSet) Then
                Return deviceList
            End If

            For Each dr As DataRow In dSet.Tables(0).Rows
                Dim device As New ManagedNetworkDevice
                ' DeviceId is set here and then set again by GetSettableDataFromDataRow from the
                ' same column, because that column is part of the select list.
                device.DeviceId = dr("DeviceId")
                GetSettableDataFromDataRow(dr, device)
                deviceList.Add(device)
            Next
        End Using

        Return deviceList
    End Function

    ''' <summary>
    ''' Devices are tied to a client only through their location. The query joins NetworkDevices to
    ''' Locations on LocationId and filters on Locations.ClientId.
    ''' </summary>
    Public Function GetAllByClientId(clientId As Integer) As IList(Of IManagedNetworkDevice) _
        Implements IManagedNetworkDeviceRepository.GetAllByClientId

        Dim deviceList As New List(Of IManagedNetworkDevice)

        ' Placeholder map: {0} is NetworkDevices, {1} to {13} are its columns, {14} is Locations,
        ' {15} is the join column, {16} is ClientId and {17} is the id. Every selected column is
        ' qualified with `NetworkDevices`, so LocationId is not ambiguous next to
        ' Locations.LocationId. For clientId 3 the statement ends with WHERE
        ' `Locations`.`ClientId` = 3.
        Dim sqlStatement As String = String.Format("SELECT `{0}`.`{1}`,`{0}`.`{2}`,`{0}`.`{3}`,`{0}`.`{4}`,`{0}`.`{5}`,`{0}`.`{6}`,`{0}`.`{7}`,`{0}`.`{8}`,`{0}`.`{9}`,`{0}`.`{10}`,`{0}`.`{11}`,`{0}`.`{12}`,`{0}`.`{13}` FROM `{0}` JOIN `{14}` ON `{0}`.`{3}` = `{14}`.`{15}` WHERE `{14}`.`{16}` = {17}",
            "NetworkDevices", "DeviceId", "Name", "LocationId", "AssetDate", "MAC", "LastContact", "IPAddress", "OS", "DeviceType", "ManufacturerName", "Sync", "ModelName", "OpenPorts", "Locations", "LocationId", "ClientId", clientId)

        ' The mapping matches GetAllByLocationId. Column names in the result carry no table
        ' prefix, so the lenient mapper finds them by their plain names.
        Using dSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then
                Return deviceList
            End If

            For Each dr As DataRow In dSet.Tables(0).Rows
                Dim device As New ManagedNetworkDevice
                device.DeviceId = dr("DeviceId")
                GetSettableDataFromDataRow(dr, device)
                deviceList.Add(device)
            Next
        End Using

        Return deviceList
    End Function

    ''' <summary>
    ''' Unlike the list methods, this returns Nothing when no row matches, so callers must check the
    ''' result before using it.
    ''' </summary>
    Public Function GetByDeviceId(argDeviceId As Integer) As IManagedNetworkDevice _
        Implements IManagedNetworkDeviceRepository.GetByDeviceId

        Dim helper As New SqlHelper("NetworkDevices")
        Dim device As New ManagedNetworkDevice
        ' The id is set before the query, so the returned device carries the requested id even if
        ' the mapper's conversion of the column were skipped.
        device.DeviceId = argDeviceId
        BuildSelectStatement(helper)
        ' Adds a DeviceId equality filter, typed as an integer, on top of the columns that
        ' BuildSelectStatement registered.
        helper.AddQuickWhereData("DeviceId", argDeviceId, SqlHelper.ColumnTypes.SqlInteger)
        Dim sql As String = helper.BuildQuickSelectStatmenet()
        Using dSet = _sqlRepository.RetrieveDataSet(sql)
            If Not SqlHelper.IsDataSetPopulated(dSet) Then
                Return Nothing
            End If
            ' Only the first row is mapped; any further rows with the same DeviceId are ignored.
            Dim dr As DataRow = dSet.Tables(0).Rows(0)
            GetSettableDataFromDataRow(dr, device)
        End Using

        Return device
    End Function

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Registers the thirteen device columns on the helper with Nothing values. Only the column
    ''' names matter here: they form the list that BuildQuickSelectStatmenet selects. Each name must
    ''' match a column that GetNetworkDeviceFromRow reads, or that method throws on the missing
    ''' column.
    ''' </summary>
    Private Sub BuildSelectStatement(ByVal argHelper As SqlHelper)
        argHelper.AddQuickSetData("DeviceId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Name", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LocationId", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AssetDate", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("MAC", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LastContact", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("IPAddress", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DeviceType", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("OS", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ManufacturerName", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Sync", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ModelName", Nothing, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("OpenPorts", Nothing, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Strict row mapper. Indexing a column that the table lacks throws ArgumentException, and CInt
    ''' on a DBNull DeviceId, LocationId or Sync throws InvalidCastException. Text columns go
    ''' through ToString, so DBNull becomes an empty string.
    ''' </summary>
    Private Function GetNetworkDeviceFromRow(ByVal argRow As DataRow) As IManagedNetworkDevice
        Dim device As New ManagedNetworkDevice

        device.DeviceId = CInt(argRow("DeviceId"))
        device.Name = argRow("Name").ToString()
        device.LocationId = CInt(argRow("LocationId"))
        device.MAC = argRow("MAC").ToString()
        device.IPAddress = argRow("IPAddress").ToString()

        ' The date is tested through its string form. A DBNull gives an empty string, IsDate is
        ' False, and LastContact keeps the default value of a new device instead of throwing.
        If (IsDate(argRow("LastContact").ToString())) Then
            device.LastContact = Convert.ToDateTime(argRow("LastContact"))
        End If

        ' AssetDate uses the same guard, so null or unparsable values leave the property at its
        ' default.
        If (IsDate(argRow("AssetDate").ToString())) Then
            device.AssetDate = Convert.ToDateTime(argRow("AssetDate"))
        End If

        ' DirectCast unboxes the raw database value. It succeeds only when the boxed type matches
        ' the enum's underlying type; a DBNull or a differently sized integer throws here.
        device.DeviceType = DirectCast(argRow("DeviceType"), ManagedEnums.NetworkDeviceType)
        device.OS = argRow("OS").ToString()
        device.ManufacturerName = argRow("ManufacturerName").ToString()
        device.Sync = CInt(argRow("Sync"))
        device.ModelName = argRow("ModelName").ToString()
        device.OpenPorts = argRow("OpenPorts").ToString()

        Return device
    End Function

    ''' <summary>
    ''' Pairs the device's writable properties with NetworkDevices columns on a helper, for use in
    ''' an insert or update statement. The two date properties are tagged SqlDateTime and everything
    ''' else SqlText, including the numeric LocationId, DeviceType and Sync. DeviceId, ModelName and
    ''' OpenPorts are not added.
    ''' </summary>
    Private Sub AddQuickSetData(ByVal argHelper As SqlHelper, ByVal argDevice As IManagedNetworkDevice)
        argHelper.AddQuickSetData("Name", argDevice.Name, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LocationId", argDevice.LocationId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("AssetDate", argDevice.AssetDate, SqlHelper.ColumnTypes.SqlDateTime)
        argHelper.AddQuickSetData("MAC", argDevice.MAC, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("LastContact", argDevice.LastContact, SqlHelper.ColumnTypes.SqlDateTime)
        argHelper.AddQuickSetData("IPAddress", argDevice.IPAddress, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("DeviceType", argDevice.DeviceType, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("OS", argDevice.OS, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ManufacturerName", argDevice.ManufacturerName, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("Sync", argDevice.Sync, SqlHelper.ColumnTypes.SqlText)
    End Sub

    ''' <summary>
    ''' Lenient mapper that fills an existing device in place. Each column is read only if the row's
    ''' table contains it, so a query that selects fewer columns still maps without throwing;
    ''' properties with no column keep their current values.
    ''' </summary>
    Private Sub GetSettableDataFromDataRow(ByVal argRow As DataRow, ByVal argDevice As IManagedNetworkDevice)
        If argRow.Table.Columns.Contains("DeviceId") Then
            argDevice.DeviceId = CInt(argRow("DeviceId"))
        End If
        If argRow.Table.Columns.Contains("Name") Then
            argDevice.Name = argRow("Name").ToString()
        End If
        If argRow.Table.Columns.Contains("LocationId") Then
            argDevice.LocationId = CInt(argRow("LocationId"))
        End If
        If argRow.Table.Columns.Contains("AssetDate") Then
            ' Unlike LastContact below, this has no DBNull guard. Convert.ToDateTime throws
            ' InvalidCastException when AssetDate is null in the row.
            argDevice.AssetDate = Convert.ToDateTime(argRow("AssetDate"))
        End If
        If argRow.Table.Columns.Contains("MAC") Then
            argDevice.MAC = argRow("MAC").ToString()
        End If
        ' AndAlso keeps the row indexer from running when the column is absent. A DBNull value
        ' leaves LastContact as it was instead of failing in Convert.ToDateTime.
        If argRow.Table.Columns.Contains("LastContact") AndAlso Not IsDBNull(argRow("LastContact")) Then
            argDevice.LastContact = Convert.ToDateTime(argRow("LastContact"))
        End If
        If argRow.Table.Columns.Contains("IPAddress") Then
            argDevice.IPAddress = argRow("IPAddress").ToString()
        End If
        If argRow.Table.Columns.Contains("OS") Then
            argDevice.OS = argRow("OS").ToString()
        End If
        If argRow.Table.Columns.Contains("DeviceType") Then
            ' This is the same unboxing DirectCast as in the strict mapper, so it carries the same
            ' type-match requirement and also throws on DBNull.
            argDevice.DeviceType = DirectCast(argRow("DeviceType"), ManagedEnums.NetworkDeviceType)
        End If
        If argRow.Table.Columns.Contains("ManufacturerName") Then
            argDevice.ManufacturerName = argRow("ManufacturerName").ToString()
        End If
        If argRow.Table.Columns.Contains("Sync") Then
            argDevice.Sync = CInt(argRow("Sync"))
        End If
        If argRow.Table.Columns.Contains("ModelName") Then
            argDevice.ModelName = argRow("ModelName").ToString()
        End If
        If argRow.Table.Columns.Contains("OpenPorts") Then
            argDevice.OpenPorts = argRow("OpenPorts").ToString()
        End If
    End Sub

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Returns one value of a column as a string. When argTargetId is above zero the value comes
    ''' from that device; otherwise it comes from one random row. Names that start with "edf.", in
    ''' any letter case, are looked up among extra-field values instead. An empty string is returned
    ''' whenever no row comes back.
    ''' </summary>
    Public Function GetColumnPreviewData(argColumnName As String, Optional ByVal argTargetId As Integer = 0) As String Implements IManagedNetworkDeviceRepository.GetColumnPreviewData

        ' ToLower is used only for the prefix test. Substring(4) removes the four-character prefix
        ' from the name exactly as it was given.
        If argColumnName.ToLower.StartsWith("edf.") Then
            Dim sql As String
            ' Backslashes are doubled and single quotes doubled so the name fits inside the quoted
            ' LIKE literal. For example, edf.O'Neil\x becomes O''Neil\\x. No wildcards are added,
            ' so the match is exact unless the name itself contains % or _.
            Dim likeValue As String = argColumnName.Substring(4).Replace("\", "\\").Replace("'", "''")
            If argTargetId > 0 Then
                ' With a target, the extra-field row's ID column is compared to the device id, and
                ' the field must belong to the network-device form constant and carry the given
                ' name.
                sql = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE `extrafield`.`FORM`={0} AND `extrafield`.`Name` LIKE '{1}' AND `extrafielddata`.`ID` = {2};", ManagedConstants.ManagedTypeNetworkDevice, likeValue, argTargetId)
            Else
                ' Without a target, ORDER BY RAND() LIMIT 1 picks any one matching value, so two
                ' calls with the same name may return different values.
                sql = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE FORM={0} AND Name LIKE '{1}' ORDER BY RAND() LIMIT 1", ManagedConstants.ManagedTypeNetworkDevice, likeValue)
            End If
            Using dSet = _sqlRepository.RetrieveDataSet(sql)
                If (dSet IsNot Nothing) AndAlso (dSet.Tables.Count > 0) AndAlso (dSet.Tables(0).Rows.Count > 0) Then
                    ' Takes the first column of the first row. ToString turns a DBNull value into
                    ' an empty string.
                    Return dSet.Tables(0).Rows(0)(0).ToString
                End If
            End Using
            ' This branch returns here, so an edf name never reaches the plain-column query below.
            Return ""
        End If

        ' For a plain name, argColumnName is placed unquoted in the select list, so it must name a
        ' column of NetworkDevices. For example, Name with target 12 gives SELECT Name FROM
        ' NetworkDevices WHERE DeviceId = 12;.
        Dim query As String
        If argTargetId > 0 Then
            query = String.Format("SELECT {0} FROM {1} WHERE {2} = {3};",
                                  argColumnName, "NetworkDevices", "DeviceId", argTargetId)
        Else
            ' As in the extra-field case, a random row supplies the sample when no target id is
            ' given.
            query = String.Format("SELECT {0} FROM {1} ORDER BY RAND() LIMIT 1;",
                                  argColumnName, "NetworkDevices")
        End If
        Using dSet = _sqlRepository.RetrieveDataSet(query)
            If (dSet IsNot Nothing) AndAlso (dSet.Tables.Count > 0) AndAlso (dSet.Tables(0).Rows.Count > 0) Then
                Return dSet.Tables(0).Rows(0)(0).ToString
            End If
        End Using

        ' Reached when the DataSet is missing or empty, including when the target id matches no
        ' device.
        Return ""
    End Function

    ''' <summary>
    ''' Builds, or returns the cached, map from object-model keys to model-information entries for
    ''' network devices. The map holds fixed device properties, one entry per extra field defined
    ''' for devices, and prefixed copies of the client and location entries. doRefresh forces a
    ''' rebuild and is passed on to the client and location repositories.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation) _
        Implements IManagedNetworkDeviceRepository.GetObjectModelLookupInformation

        ' Prefix for the readable column keys of extra fields. The dictionary keys for extra
        ' fields use "NetworkDevice.Edf." instead.
        Const networkDeviceText As String = "NetworkDevice"

        Dim networkDeviceEdfColumnKey As String
        Dim networkDeviceEdfQueryString As String
        Dim networkDevicedbQueryString As String
        Dim networkDeviceEdfReferences As String
        Dim networkDeviceEdfAdditionalInfo As String

        ' Holds the client lookup first and is then reused for the location lookup.
        Dim relatedLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        ' A rebuild happens when there is no cache, when the cache is empty, or when a refresh is
        ' requested; otherwise the existing dictionary is returned untouched.
        If _networkDeviceObjectModelLookup Is Nothing _
            OrElse _networkDeviceObjectModelLookup.Count = 0 _
            OrElse doRefresh Then

            _networkDeviceObjectModelLookup = Nothing
            ' The field points at the new dictionary before it is filled. The local alias below is
            ' the same instance, so every addition lands in the cache.
            _networkDeviceObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)
            Dim networkDeviceObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = _networkDeviceObjectModelLookup

            ' Argument order for each entry: the dictionary, the key, the display text (the same
            ' as the key for fixed entries), a fourth value (empty except for DeviceLibrary), the
            ' data type, a value list, a join written as table|condition, the SQL expression, a
            ' description and a condition note. DATEDIFF(NOW(), AssetDate) counts calendar days,
            ' so an asset dated ten days ago reads 10.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Asset.AssetAge.Days", _
                                                  "NetworkDevice.Asset.AssetAge.Days", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "DATEDIFF(NOW(), NetworkDevices.AssetDate)", _
                                                  "How old the asset is in days.", String.Empty)

            ' Fields read straight from a NetworkDevices column need no join, so the join argument
            ' stays empty.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Asset.StartDate", _
                                                  "NetworkDevice.Asset.StartDate", String.Empty,
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeDate, String.Empty,
                                                  String.Empty, "NetworkDevices.AssetDate",
                                                  "Date of the asset.", String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.General.Name", _
                                                  "NetworkDevice.General.Name", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.Name", _
                                                  "Name of the Network Device.", String.Empty)

            ' DeviceType holds a code. The join to LookupDeviceCode on DeviceCode returns the
            ' readable DeviceType text, and the FMYSQL query supplies the selectable values. The F
            ' prefix sits where the extra-field code below adds F when UnEditable is 1.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.General.Type", _
                                                  "NetworkDevice.General.Type", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, _
                                                  "FMYSQL:SELECT DeviceType FROM LookupDeviceCode", _
                                                  "LookupDeviceCode|LookupDeviceCode.DeviceCode=NetworkDevices.DeviceType", _
                                                  "LookupDeviceCode.DeviceType", _
                                                  "Type of the Network Device.", _
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.General.OS",
                                                  "NetworkDevice.General.OS", String.Empty,
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty,
                                                  String.Empty, "NetworkDevices.OS",
                                                  "Operating System running the Network Device.", String.Empty)

            ' LastContact is the same column that the device mappers read into LastContact.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastContactDate", _
                                                  "NetworkDevice.EvvaLin.LastContactDate", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeDate, String.Empty, _
                                                  String.Empty, "NetworkDevices.LastContact", _
                                                  "Last time the device communicated with the EvvaLin server.", String.Empty)

            ' This entry reads a LastInventory column, which the mappers and select lists above
            ' never touch.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastInventoryDate", _
                                                  "NetworkDevice.EvvaLin.LastInventoryDate", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeDate, String.Empty, _
                                                  String.Empty, "NetworkDevices.LastInventory", _
                                                  "Last time inventory information was sent to the EvvaLin server.", String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Network.LocalAddress", _
                                                  "NetworkDevice.Network.LocalAddress", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.IpAddress", _
                                                  "Local IP Address of the Device.", String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Network.MacAddress", _
                                                  "NetworkDevice.Network.MacAddress", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.Mac", _
                                                  "MAC address of the Device.", String.Empty)

            ' Community names apply to SNMP v1 and v2. The last argument records that condition,
            ' whereas v3 entries below say version 3.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.ReadCommunityName", _
                                                  "NetworkDevice.Snmp.Access.ReadCommunityName", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.SnmpCOMM", _
                                                  "The network device's community read name", "SNMP Version 1 or 2 is beting used.")

            ' SnmpVersions is tested as bit flags: the bit with value 4 marks v3. Devices without
            ' it yield 0, which the value list labels "Not SNMPv3". Value lists are written as
            ' key|label pairs joined by ||.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.V3AuthorizationMethod", _
                                                  "NetworkDevice.Snmp.Access.V3AuthorizationMethod", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality, _
                                                  "KVP:1|MD5||2|SHA||0|Not SNMPv3", String.Empty, _
                                                  "IF(NetworkDevices.SnmpVersions & 4 = 4, NetworkDevices.SnmpV3AuthMethod, 0)", _
                                                  "Authorization method for SNMP v3 enabled devices", "SNMP Version 3 is being used.")

            ' Returns the stored column directly, with no version test; only the condition note
            ' ties it to v3.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.V3AuthorizationPassword", _
                                                  "NetworkDevice.Snmp.Access.V3AuthorizationPassword", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.SnmpV3AuthPassword", _
                                                  "Authorization password for SNMP v3 enabled devices", "SNMP Version 3 is being used.")

            ' Same bit test as the authorization method. The list maps 1, 2 and 3 to cipher names
            ' and 0 to the non-v3 case.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.V3EncryptionMethod", _
                                                  "NetworkDevice.Snmp.Access.V3EncryptionMethod", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality, _
                                                  "KVP:1|DES||2|AES||3|3DES||0|Not SNMPv3", String.Empty, _
                                                  "IF(NetworkDevices.SnmpVersions & 4 = 4, NetworkDevices.SnmpV3EncryptMethod, 0)", _
                                                  "Encryption method for SNMP v3 enabled devices", "SNMP Version 3 is being used.")

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.V3EncryptionPassword", _
                                                  "NetworkDevice.Snmp.Access.V3EncryptionPassword", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.SnmpV3EncryptPassword", _
                                                  "Encryption password for SNMP v3 enabled devices", "SNMP Version 3 is being used.")

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.V3Username", _
                                                  "NetworkDevice.Snmp.Access.V3Username", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.SnmpV3User", _
                                                  "Authorization username for SNMP v3 enabled devices", "SNMP Version 3 is being used.")

            ' The nested IF reports the highest version bit that is set. SnmpVersions 6 (bits 2
            ' and 4) gives 3, 3 gives 2, 1 gives 1 and 0 gives 0. The FKVP list maps each number
            ' to itself.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.Version", _
                                                  "NetworkDevice.Snmp.Access.Version", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, _
                                                  "FKVP:0|0||1|1||2|2||3|3", String.Empty, _
                                                  "IF(((NetworkDevices.SnmpVersions & 4) = 4), 3, IF((NetworkDevices.SnmpVersions & 2) = 2, 2, IF((NetworkDevices.SnmpVersions & 1)=1, 1, 0)))", _
                                                  "Version of SNMP device is using (1, 2, 3) or 0 if not set.", String.Empty)

            ' The write community name comes from the CommunitySet column, while the read name
            ' comes from SnmpCOMM.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.Access.WriteCommunityName", _
                                                  "NetworkDevice.Snmp.Access.WriteCommunityName", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.CommunitySet", _
                                                  "The network device's community write name", "SNMP Version 1 or 2 is being used.")

            ' The SystemInfo entries all join ProbeInternal_SystemInfo one-to-one on DeviceId and
            ' read one column each.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Contact", _
                                                  "NetworkDevice.Snmp.SystemInfo.Contact", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysContact", _
                                                  "The textual identification of the contact person for this managed node, together with information on how to contact this person.", _
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Description", _
                                                  "NetworkDevice.Snmp.SystemInfo.Description", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysDescr", _
                                                  "A textual description of the entity. This value should include the full name and version identification of the system's hardware type, software operating-system, and networking software.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Location", _
                                                  "NetworkDevice.Snmp.SystemInfo.Location", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysLocation", _
                                                  "The physical location of this node (e.g., `telephone closet, 3rd floor').", _
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Name", _
                                                  "NetworkDevice.Snmp.SystemInfo.Name", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysName", _
                                                  "An administratively-assigned name for this managed node. By convention, this is the node's fully-qualified domain name.", _
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.ObjectIdentifier", _
                                                  "NetworkDevice.Snmp.SystemInfo.ObjectIdentifier", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysObjectId", _
                                                  "The vendor's authoritative identification of the network management subsystem contained in the entity. This value is allocated within the SMI enterprises subtree (1.3.6.1.4.1) and provides an easy and unambiguous means for determining `what kind of box' is being managed.",
                                                  String.Empty)

            ' SysServices is exposed as a number, unlike the other SystemInfo fields, which are
            ' text.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Services", _
                                                  "NetworkDevice.Snmp.SystemInfo.Services", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "ProbeInternal_SystemInfo.SysServices", _
                                                  "A value which indicates the set of services that this entity primarily offers.",
                                                  String.Empty)

            ' SNMPTree holds a comma-separated list of library ids. FIND_IN_SET returns the
            ' 1-based position of DeviceLibrary.ID in it, and the stringSplit call (which must
            ' exist in the database) takes that element back out to compare. With SNMPTree "4,9"
            ' and ID 9, the position is 2, the element is 9, and the rows join.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.DeviceLibrary.Type",
                                                  "NetworkDevice.DeviceLibrary.Type", "DeviceLibrary",
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText,
                                                  "MYSQL: SELECT GUID, DeviceName FROM DeviceLibrary",
                                                  "DeviceLibrary|stringSplit(NetworkDevices.SNMPTree, ',', FIND_IN_SET(DeviceLibrary.ID, NetworkDevices.SNMPTree)) = DeviceLibrary.ID",
                                                  "DeviceLibrary.DeviceName",
                                                  "The network device's association with EvvaLin's detected device library.", String.Empty)

            ' TIMESTAMPDIFF counts only whole units and truncates, so an asset dated 45 days ago
            ' reads 1 month.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Asset.AssetAge.Months", _
                                                  "NetworkDevice.Asset.AssetAge.Months", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(MONTH, NetworkDevices.AssetDate, NOW())", _
                                                  "How old the asset is in whole months.",
                                                  String.Empty)

            ' Weeks are also truncated: 20 days gives 2.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Asset.AssetAge.Weeks", _
                                                  "NetworkDevice.Asset.AssetAge.Weeks", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(WEEK, NetworkDevices.AssetDate, NOW())", _
                                                  "How old the asset is in whole weeks.",
                                                  String.Empty)

            ' These age entries measure from LastContact to NOW(). A NULL LastContact makes
            ' TIMESTAMPDIFF return NULL rather than 0.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastContactAge.Days", _
                                                  "NetworkDevice.EvvaLin.LastContactAge.Days", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(DAY, NetworkDevices.LastContact, NOW())", _
                                                  "Number of whole days since the device communicated with the EvvaLin server.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastContactAge.Hours", _
                                                  "NetworkDevice.EvvaLin.LastContactAge.Hours", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(HOUR, NetworkDevices.LastContact, NOW())", _
                                                  "Number of whole hours since the device communicated with the EvvaLin server.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastContactAge.Minutes", _
                                                  "NetworkDevice.EvvaLin.LastContactAge.Minutes", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(MINUTE, NetworkDevices.LastContact, NOW())", _
                                                  "Number of whole minutes since the device communicated with the EvvaLin server.",
                                                  String.Empty)

            ' Inventory age entries follow the same pattern over the LastInventory column.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastInventoryAge.Days", _
                                                  "NetworkDevice.EvvaLin.LastInventoryAge.Days", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(DAY, NetworkDevices.LastInventory, NOW())", _
                                                  "Number of whole days since inventory information was sent to the EvvaLin server.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastInventoryAge.Hours", _
                                                  "NetworkDevice.EvvaLin.LastInventoryAge.Hours", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(HOUR, NetworkDevices.LastInventory, NOW())", _
                                                  "Number of whole months since inventory information was sent to the EvvaLin server.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.EvvaLin.LastInventoryAge.Minutes", _
                                                  "NetworkDevice.EvvaLin.LastInventoryAge.Minutes", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  String.Empty, "TIMESTAMPDIFF(MINUTE, NetworkDevices.LastInventory, NOW())", _
                                                  "Number of whole weeks since inventory information was sent to the EvvaLin server.",
                                                  String.Empty)

            ' The uptime entries treat IFNULL(SysUptime, 0)/6000 as minutes. They subtract that
            ' many minutes from NOW() and measure the gap back to NOW() in the named unit, so a
            ' missing uptime gives 0.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Uptime.Days", _
                                                  "NetworkDevice.Snmp.SystemInfo.Uptime.Days", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "TIMESTAMPDIFF(DAY, DATE_ADD(NOW(), INTERVAL -(IFNULL(ProbeInternal_SystemInfo.SysUptime, 0)/6000) MINUTE), NOW())", _
                                                  "The time in whole days since the network management portion of the system was last re-initialized.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Uptime.Hours", _
                                                  "NetworkDevice.Snmp.SystemInfo.Uptime.Hours", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "TIMESTAMPDIFF(HOUR, DATE_ADD(NOW(), INTERVAL -(IFNULL(ProbeInternal_SystemInfo.SysUptime, 0)/6000) MINUTE), NOW())", _
                                                  "The time in whole hours since the network management portion of the system was last re-initialized.",
                                                  String.Empty)

            ' The minutes entry returns the quotient itself, not a TIMESTAMPDIFF, so it can be
            ' fractional, unlike the whole-unit entries.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Uptime.Minutes", _
                                                  "NetworkDevice.Snmp.SystemInfo.Uptime.Minutes", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "IFNULL(ProbeInternal_SystemInfo.SysUptime, 0)/6000", _
                                                  "The time in minutes since the network management portion of the system was last re-initialized.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Uptime.Months", _
                                                  "NetworkDevice.Snmp.SystemInfo.Uptime.Months", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "TIMESTAMPDIFF(MONTH, DATE_ADD(NOW(), INTERVAL -(IFNULL(ProbeInternal_SystemInfo.SysUptime, 0)/6000) MINUTE), NOW())", _
                                                  "The time in whole months since the network management portion of the system was last re-initialized.",
                                                  String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Snmp.SystemInfo.Uptime.Weeks", _
                                                  "NetworkDevice.Snmp.SystemInfo.Uptime.Weeks", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeNumber, String.Empty, _
                                                  "ProbeInternal_SystemInfo|ProbeInternal_SystemInfo.DeviceId = NetworkDevices.DeviceId", _
                                                  "TIMESTAMPDIFF(WEEK, DATE_ADD(NOW(), INTERVAL -(IFNULL(ProbeInternal_SystemInfo.SysUptime, 0)/6000) MINUTE), NOW())", _
                                                  "The time in whole weeks since the network management portion of the system was last re-initialized.",
                                                  String.Empty)

            ' Manufacturer and model map to the same columns that the mappers read into
            ' ManufacturerName and ModelName.
            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Hardware.Manufacturer", _
                                                  "NetworkDevice.Hardware.Manufacturer", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.ManufacturerName", _
                                                  "The Manufacturer Name of the Network Device", String.Empty)

            ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, "NetworkDevice.Hardware.Model", _
                                                  "NetworkDevice.Hardware.Model", String.Empty, _
                                                  EvvaLinObjectModelInformation.DataTypeEnum.TypeText, String.Empty, _
                                                  String.Empty, "NetworkDevices.ModelName", _
                                                  "The Model Name of the Network Device", String.Empty)

            ' The rows are read by position below (0 LTGuid, 1 Name, 2 Section, 3 Fill, 4 FType, 5
            ' UnEditable), so the select list must keep this order.
            Dim sql As String = "SELECT LTGuid,Name,Section,Fill,FType,UnEditable FROM ExtraField WHERE FORM= 5"

            Using dSet = _sqlRepository.RetrieveDataSet(sql)
                If SqlHelper.IsDataSetPopulated(dSet) Then
                    For Each dr As DataRow In dSet.Tables(0).Rows
                        ' Section "Warranty" with Name "Expires" gives NetworkDevice.Extra Data
                        ' Field.Warranty.Expires. An empty Section uses Default in its place.
                        If dr(2).ToString.Length > 0 Then
                            networkDeviceEdfColumnKey = networkDeviceText & ".Extra Data Field." & dr(2).ToString & "." & dr(1).ToString
                        Else
                            networkDeviceEdfColumnKey = networkDeviceText & ".Extra Data Field.Default." & dr(1).ToString
                        End If
                        ' The per-field strings are reset on each row, so values from the previous
                        ' field cannot carry over. References and the SQL expression always stay
                        ' empty for extra fields.
                        networkDeviceEdfQueryString = String.Empty
                        networkDevicedbQueryString = String.Empty
                        networkDeviceEdfReferences = String.Empty
                        networkDeviceEdfAdditionalInfo = String.Empty
                        ' Assigning Nothing gives the enum's zero value, but every branch of the
                        ' Select below sets the type.
                        Dim networkDeviceEdfType As EvvaLinObjectModelInformation.DataTypeEnum = Nothing
                        ' FType is compared as a string. 0 and anything unknown become text, 1
                        ' becomes a boolean, and 2 also parses Fill into a value list.
                        Select Case dr(4).ToString
                            Case "0" '(Textbox)
                                networkDeviceEdfType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                            Case "1" '(Checkbox)
                                networkDeviceEdfType = EvvaLinObjectModelInformation.DataTypeEnum.TypeBoolean
                            Case "2" '(SQL)
                                networkDeviceEdfType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                                Dim fillDescs() As String
                                ' Only the part of Fill before the first | describes the values,
                                ' split on ~. Whatever follows the | is read later as additional
                                ' info.
                                If dr(3).ToString.Contains("|") Then
                                    fillDescs = dr(3).ToString.Split(New Char() {"|"c})(0).Split(New Char() {"~"c})
                                Else
                                    fillDescs = dr(3).ToString.Split(New Char() {"~"c})
                                End If
                                ' At least two ~ pieces are needed; a single piece leaves the
                                ' value list empty.
                                If fillDescs.Length > 1 Then
                                    ' A non-empty first piece means literal values. Each value
                                    ' becomes its own key and label, so Fill "Red~Blue" gives
                                    ' KVP:Red|Red||Blue|Blue, or FKVP: when UnEditable is "1".
                                    If fillDescs(0).Length > 0 Then 'key value pair
                                        For kvpIterator As Integer = 0 To fillDescs.Length - 1
                                            fillDescs(kvpIterator) &= String.Format("|{0}", fillDescs(kvpIterator))
                                        Next
                                        networkDeviceEdfQueryString = String.Format("{0}KVP:{1}", If(dr(5).ToString = "1", "F", ""), String.Join("||", fillDescs))
                                    Else ' mysql query
                                        ' An empty first piece means the second piece is a query.
                                        ' Fill "~SELECT x FROM t" gives MYSQL:SELECT x FROM t, and
                                        ' any further pieces are ignored.
                                        networkDeviceEdfQueryString = String.Format("{0}MYSQL:{1}", If(dr(5).ToString = "1", "F", ""), fillDescs(1))
                                    End If
                                End If
                            Case Else
                                networkDeviceEdfType = EvvaLinObjectModelInformation.DataTypeEnum.TypeText
                        End Select
                        ' Splitting the whole Fill on | gives the additional info as the second
                        ' piece. For "A~B|Pick one" it is "Pick one"; pieces after the second are
                        ' dropped.
                        Dim networkDeviceFillDesc() As String = dr(3).ToString.Split(New Char() {"|"c})
                        If networkDeviceFillDesc.Count > 1 Then
                            networkDeviceEdfAdditionalInfo = networkDeviceFillDesc(1)
                        End If
                        ' The dictionary key uses LTGuid, so fields that share a name and section
                        ' still get separate entries. The additional info is passed in the
                        ' position where fixed entries pass their description.
                        ManagedSqlHelpers.AddModelInformation(networkDeviceObjectModelLookup, _
                            "NetworkDevice.Edf." & dr(0).ToString, networkDeviceEdfColumnKey, String.Empty, networkDeviceEdfType, networkDeviceEdfQueryString, _
                            networkDeviceEdfReferences, networkDevicedbQueryString, networkDeviceEdfAdditionalInfo, _
                            String.Empty)
                    Next
                End If
            End Using

            ' The client repository's own lookup, refreshed when doRefresh is set, is merged in
            ' below under a NetworkDevice prefix.
            relatedLookup = DirectCast(_context.Clients(), ManagedSqlClientRepository).GetObjectModelLookupInformation(doRefresh)

            For Each key As String In relatedLookup.Keys
                Dim newObj As New EvvaLinObjectModelInformation
                ' The prefixes below are applied to the result of Clone, not to the entry that the
                ' client repository holds.
                newObj = DirectCast(relatedLookup(key).Clone, EvvaLinObjectModelInformation)
                ' Key and text both gain the prefix. A client entry keyed Client.Name would become
                ' NetworkDevice.Client.Name.
                newObj.ObjectModelKey = "NetworkDevice." & newObj.ObjectModelKey
                newObj.ObjectModelText = "NetworkDevice." & newObj.ObjectModelText
                ' Only non-empty collection paths get the Client. prefix, so entries without one
                ' keep an empty path.
                If newObj.CollectionNodes.Length > 0 Then
                    newObj.CollectionNodes = "Client." & newObj.CollectionNodes
                End If
                ' Indexer assignment overwrites rather than throwing on a duplicate, so a related
                ' key that collides with an existing key replaces it.
                networkDeviceObjectModelLookup("NetworkDevice." & key) = newObj
            Next

            ' Location entries are merged after client entries, so on a key collision the location
            ' entry wins.
            relatedLookup = DirectCast(_context.Locations(), ManagedSqlLocationRepository).GetObjectModelLookupInformation(doRefresh)

            For Each key As String In relatedLookup.Keys
                Dim newObj As New EvvaLinObjectModelInformation
                newObj = DirectCast(relatedLookup(key).Clone, EvvaLinObjectModelInformation)
                newObj.ObjectModelKey = "NetworkDevice." & newObj.ObjectModelKey
                newObj.ObjectModelText = "NetworkDevice." & newObj.ObjectModelText
                ' Location entries follow the client pattern, but their collection paths are
                ' prefixed with Location.
                If newObj.CollectionNodes.Length > 0 Then
                    newObj.CollectionNodes = "Location." & newObj.CollectionNodes
                End If
                networkDeviceObjectModelLookup("NetworkDevice." & key) = newObj
            Next

        End If

        ' Returns the cached instance itself. The same dictionary is handed out on every call
        ' until the next rebuild.
        Return _networkDeviceObjectModelLookup

    End Function

#End Region

End Class
