' Reads mobile devices and their installed apps from a MySQL database and writes back only a
' device's client, location and contact links. Every device list comes from SELECT_SQL rows mapped
' by GetMobileDeviceFromRow, and the client and location filters load all rows and filter them in
' memory. GetColumnPreviewData returns one real or random sample value for a report column, and
' GetObjectModelLookupInformation builds and caches the report object model. That model also folds
' in the models of the client and location repositories, reached through the context given to the
' constructor. Create and Delete write nothing.
Imports System.Text.RegularExpressions
Imports VelbeNor.ManagedEnums

Public Class ManagedSqlMobileDeviceRepository
    Implements IManagedMobileDeviceRepository

    ''' <summary>
    ''' Keeps the SQL repository for every query and the context used only to reach the client and
    ''' location repositories when the object model is built.
    ''' </summary>
    Sub New(ByRef argDb As IManagedSqlRepository, ByRef context As IContext)
        _sqlRepository = argDb
        _context = context
    End Sub

    ''' <summary>
    ''' The LEFT JOIN keeps devices that have no mobiledeviceinfo row, and their info columns come
    ''' back as DBNull. MobileId and DeviceType are qualified with mobiledevices because both joined
    ''' tables have a MobileId column (see the ON clause), so an unqualified name could be
    ''' ambiguous.
    ''' </summary>
    Private Const SELECT_SQL As String =
            "SELECT mobileDevices.MobileId, ClientId, LocationId, ContactId, DeviceName, OsType, PropertyStatus, ModelName, OsVersion, MAC, IPAddr, UDID, mobiledevices.DeviceType, CpuTotal, Manufacturer, CpuType, DiskTotal, PhoneNumber, TotalMemory FROM mobiledevices LEFT JOIN mobiledeviceinfo ON mobiledevices.MobileId=mobiledeviceinfo.mobileid"

    Private _sqlRepository As IManagedSqlRepository
    Private _context As IContext
    ''' <summary>
    ''' Cache filled by GetObjectModelLookupInformation. Nothing means it has not been built yet.
    ''' </summary>
    Private _mobileObjectModelLookup As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing


    ''' <summary>
    ''' The entity is ignored, so every call returns -1.
    ''' </summary>
    Public Function Create(entity As IManagedMobileDevice) As Integer Implements IManagedRepository(Of IManagedMobileDevice).Create
        'Can't just create a mobile if it has no real data at all.
        Return -1
    End Function

    Public Function Delete(entity As IManagedMobileDevice) As Integer Implements IManagedRepository(Of IManagedMobileDevice).Delete
        'We don't delete devices, the push service does a clean-up when it needs room or gives a sign of the device being gone in the Data Push.
        Return -1
    End Function

    ''' <summary>
    ''' A null dataset or one with no tables gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetAll() As IList(Of IManagedMobileDevice) Implements IManagedRepository(Of IManagedMobileDevice).GetAll
        Dim retrievedMobileDevices As IList(Of IManagedMobileDevice) = New List(Of IManagedMobileDevice)

        Using dataset = _sqlRepository.RetrieveDataSet(SELECT_SQL)
            If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 Then
                For Each row As DataRow In dataset.Tables(0).Rows
                    retrievedMobileDevices.Add(GetMobileDeviceFromRow(row))
                Next
            End If
        End Using

        Return retrievedMobileDevices
    End Function

    ''' <summary>
    ''' Only the fields set in FillHelperFromDevice are written, so changes to a name, OS or
    ''' hardware field on the entity are not saved. The caller gets the repository's return value
    ''' unchanged, or -1 for a null entity.
    ''' </summary>
    Public Function Update(entity As IManagedMobileDevice) As Integer Implements IManagedRepository(Of IManagedMobileDevice).Update
        If entity Is Nothing Then
            Return -1
        End If

        Dim sqlHelperStatement = New SqlHelper("mobiledevices")
        FillHelperFromDevice(entity, sqlHelperStatement)

        Return _sqlRepository.ExecuteInsertGetIdentifier(sqlHelperStatement.BuildQuickUpdateSqlStatment(False))
    End Function

    ''' <summary>
    ''' The query has no WHERE clause. Every device is fetched and compared here, so the cost grows
    ''' with the whole table. The row lookup "ClientID" still finds the selected "ClientId" column,
    ''' because DataRow name lookup falls back to a case-insensitive match. A DBNull ClientId would
    ''' make the CType throw.
    ''' </summary>
    Public Function GetAllByClientId(argClientId As Integer) As IList(Of IManagedMobileDevice) Implements IManagedMobileDeviceRepository.GetAllByClientId
        Dim retrievedMobileDevices As IList(Of IManagedMobileDevice) = New List(Of IManagedMobileDevice)

        Using dataset = _sqlRepository.RetrieveDataSet(SELECT_SQL)
            If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 AndAlso dataset.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In dataset.Tables(0).Rows
                    If CType(row("ClientID"), Integer) = argClientId Then
                        retrievedMobileDevices.Add(GetMobileDeviceFromRow(row))
                    End If
                Next
            End If
        End Using
        Return retrievedMobileDevices
    End Function

    ''' <summary>
    ''' Same full-table read and in-memory filter as GetAllByClientId, but on LocationId.
    ''' </summary>
    Public Function GetAllByLocationId(argLocationId As Integer) As IList(Of IManagedMobileDevice) Implements IManagedMobileDeviceRepository.GetAllByLocationId
        Dim retrievedMobileDevices As IList(Of IManagedMobileDevice) = New List(Of IManagedMobileDevice)

        Using dataset = _sqlRepository.RetrieveDataSet(SELECT_SQL)
            If dataset IsNot Nothing AndAlso dataset.Tables.Count > 0 AndAlso dataset.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In dataset.Tables(0).Rows
                    If CType(row("LocationID"), Integer) = argLocationId Then
                        retrievedMobileDevices.Add(GetMobileDeviceFromRow(row))
                    End If
                Next
            End If
        End Using
        Return retrievedMobileDevices
    End Function

    ''' <summary>
    ''' Returns Nothing for any OS other than Android or iOS, and an empty list when the device has
    ''' no apps or does not exist, so callers must handle both.
    ''' </summary>
    Public Function GetAllInventoryApps(mobileId As Integer, osType As MobileOperatingSystem) As IList(Of IManagedMobileDeviceApp) Implements IManagedMobileDeviceRepository.GetAllInventoryApps
        Dim sqlStatement As String = ""
        Dim retrievedApps As IList(Of IManagedMobileDeviceApp) = New List(Of IManagedMobileDeviceApp)
        ' mobileId is an Integer, so only digits can reach the WHERE clause.
        Dim baseWhereStatement As String = String.Format("WHERE `{0}`.`{1}`={2}", "mobiledevices", "MobileID", mobileId)

        Select Case osType
            Case MobileOperatingSystem.Android
                ' For Android and device 42 this builds: SELECT
                ' `AppName`,`AppVersion`,`Entered`,`MobileAndroidAppLookup`.`AppId` FROM
                ' `mobiledevices` LEFT JOIN `MobileAndroidInstalledApps` ON
                ' `mobiledevices`.`MobileID`=`MobileAndroidInstalledApps`.`MobileId` LEFT JOIN
                ' `MobileAndroidAppLookup` ON
                ' `MobileAndroidInstalledApps`.`AppId`=`MobileAndroidAppLookup`.`AppId` WHERE
                ' `mobiledevices`.`MobileID`=42. AppId is qualified with the lookup table because
                ' both joined tables carry it.
                sqlStatement = String.Format("SELECT `{0}`,`{1}`,`{2}`,`{8}`.`{9}` FROM `{3}` LEFT JOIN `{5}` ON `{3}`.`{4}`=`{5}`.`{6}` LEFT JOIN `{8}` ON `{5}`.`{7}`=`{8}`.`{9}` {10}", "AppName", "AppVersion", "Entered", "mobiledevices", "MobileID", "MobileAndroidInstalledApps", "MobileId", "AppId", "MobileAndroidAppLookup", "AppId", baseWhereStatement)
            Case MobileOperatingSystem.iOS
                ' Same shape as the Android query, using the iOS installed-apps and lookup tables.
                sqlStatement = String.Format("SELECT `{0}`,`{1}`,`{2}`,`{8}`.`{9}` FROM `{3}` LEFT JOIN `{5}` ON `{3}`.`{4}`=`{5}`.`{6}` LEFT JOIN `{8}` ON `{5}`.`{7}`=`{8}`.`{9}` {10}", "AppName", "AppVersion", "Entered", "mobiledevices", "MobileID", "MobileIosInstalledApps", "MobileId", "AppId", "MobileIosAppLookup", "AppId", baseWhereStatement)
        End Select

        If String.IsNullOrEmpty(sqlStatement) Then
            Return Nothing
        End If

        Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    ' A device with no apps still yields one row from the LEFT JOINs with every
                    ' app column null.
                    If IsDBNull(row("AppName")) Then Continue For
                    Dim app = New ManagedMobileDeviceApp
                    ' The app-less row from the LEFT JOIN is skipped above.
                    app.AppId = CInt(row("AppId"))
                    If Not IsDBNull(row("AppName")) Then app.AppName = row("AppName")
                    If Not IsDBNull(row("AppVersion")) Then app.AppVersion = row("AppVersion")
                    If Not IsDBNull(row("Entered")) Then app.Entered = CDate(row("Entered"))
                    retrievedApps.Add(app)
                Next
            End If
        End Using

        Return retrievedApps
    End Function

    ''' <summary>
    ''' Text columns use ToString, so DBNull becomes "". The three numeric info columns fall back to
    ''' 0 when they are DBNull. The id, OsType, DeviceType and PropertyStatus columns are cast
    ''' directly, so a DBNull in any of them throws. An integer outside an enum's members is kept as
    ''' that number.
    ''' </summary>
    Private Function GetMobileDeviceFromRow(argRow As DataRow) As IManagedMobileDevice
        Return New ManagedMobileDevice With {
                .MobileId = CType(argRow("MobileID"), Integer),
                .ContactId = CType(argRow("ContactID"), Integer),
                .ClientId = CType(argRow("ClientID"), Integer),
                .LocationId = CType(argRow("LocationID"), Integer),
                .OS = CType(argRow("OsType"), MobileOperatingSystem),
                .DeviceType = CType(argRow("DeviceType"), MobileDeviceType),
                .PropertyStatus = CType(argRow("PropertyStatus"), MobilePropertyStatus),
                .ModelName = argRow("ModelName").ToString,
                .DeviceName = argRow("DeviceName").ToString,
                .OSVersion = argRow("OsVersion").ToString,
                .MAC = argRow("MAC").ToString,
                .IPAddress = argRow("IPAddr").ToString,
                .UDID = argRow("UDID").ToString,
                .CPUCoreCount = If(IsDBNull(argRow("CpuTotal")), 0, CType(argRow("CpuTotal"), Integer)),
                .ManufacturerName = argRow("Manufacturer").ToString,
                .CPUType = argRow("CpuType").ToString,
                .DiskTotal = If(IsDBNull(argRow("DiskTotal")), 0, CType(argRow("DiskTotal"), Integer)),
                .PhoneNumber = argRow("PhoneNumber").ToString,
                .TotalMemory = If(IsDBNull(argRow("TotalMemory")), 0, CType(argRow("TotalMemory"), Integer))
            }
    End Function

    ''' <summary>
    ''' Only the three link columns go into SET, and MobileID forms the WHERE, so each update
    ''' touches one mobiledevices row.
    ''' </summary>
    Private Sub FillHelperFromDevice(argDevice As IManagedMobileDevice, argHelper As SqlHelper)
        argHelper.AddQuickSetData("LocationID", argDevice.LocationId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ContactID", argDevice.ContactId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickSetData("ClientID", argDevice.ClientId, SqlHelper.ColumnTypes.SqlText)
        argHelper.AddQuickWhereData("MobileID", argDevice.MobileId, SqlHelper.ColumnTypes.SqlText)
    End Sub


    ''' <summary>
    ''' For integrated reporting.  Returns only data.
    ''' </summary>
    ''' <param name="argColumnName"></param>
    ''' <param name="argTargetId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetColumnPreviewData(argColumnName As String, Optional argTargetId As Integer = 0) As String Implements IManagedMobileDeviceRepository.GetColumnPreviewData
        ' Each branch below either returns or leaves argColumnName ready for the generic query at
        ' the end. Only the final Else reaches the regex check.
        Dim sqlStatement As String

        ' Column names that start with "edf" in any case are extra fields, looked up by name
        ' with LIKE, so % and _ in the name act as wildcards. Backslashes and single quotes
        ' are doubled so the name stays inside the MySQL string literal. When no value is
        ' found, the result is "".
        If (argColumnName.ToLower.StartsWith("edf") = True) Then
            If argTargetId > 0 Then
                ' Substring(4) drops the first four characters, so "edf.Warranty" is looked up as
                ' "Warranty". A name shorter than four characters makes Substring throw. With a
                ' target id the value is tied to that ExtraFieldData ID.
                sqlStatement = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE `extrafield`.`FORM`={0} AND `extrafield`.`Name` LIKE '{1}' AND `extrafielddata`.`ID` = {2};", ManagedConstants.ManagedTypeMobileDevice, argColumnName.Substring(4).Replace("\", "\\").Replace("'", "''"), argTargetId)
            Else
                ' Without a target, one matching value is picked at random for a design-time
                ' preview.
                sqlStatement = String.Format("SELECT Value FROM ExtraFieldData LEFT JOIN extraField ON ExtraFieldData.ExtraFieldId=ExtraField.Id WHERE FORM={0} AND Name LIKE '{1}' ORDER BY RAND() LIMIT 1", ManagedConstants.ManagedTypeMobileDevice, argColumnName.Substring(4).Replace("\", "\\").Replace("'", "''"))
            End If

            Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                    Return dataSet.Tables(0).Rows(0).Item(0).ToString
                End If
            End Using
            ' Also returned when a query gives a row-less or table-less dataset.
            Return ""
        ElseIf argColumnName = "OS" Then
            'If user is previewing rather than script design we need to do some kind of translation on the preview data
            If argTargetId > 0 Then
                'Get ID from mobile device
                sqlStatement = String.Format("SELECT {0} FROM {1} WHERE {2} = {3};", "OsType", "mobiledevices", "MobileID", argTargetId)

                ' An unknown MobileID gives no rows, so "" is returned.
                Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                    If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                        ' The stored integer is cast to the enum so that the preview shows its
                        ' name. A number with no matching member comes back as digits. If no
                        ' row is found, the result is "".
                        Return CType(dataSet.Tables(0).Rows(0).Item(0), MobileOperatingSystem).ToString()
                    End If
                End Using
                Return ""
            Else
                'Select at RANDOM from all the possible values instead
                Dim v As Array = System.Enum.GetValues(GetType(MobileOperatingSystem))
                ' Random.Next's upper bound is exclusive, so with three members i is 0, 1 or 2,
                ' covering every member once.
                Dim vCount As Integer = v.Length
                ' A new Random per call is seeded from the clock, so calls in quick succession can
                ' pick the same member.
                Dim r As New Random()
                Dim i As Integer = r.Next(0, vCount)

                Return CType(v.GetValue(i), MobileOperatingSystem).ToString
            End If
        ElseIf argColumnName.StartsWith("DeviceType.") Then
            'If user is previewing rather than script design we need to do some kind of translation on the preview data
            If argTargetId > 0 Then
                'Get ID from mobile device
                sqlStatement = String.Format("SELECT {0} FROM {1} WHERE {2} = {3};", "DeviceType", "mobiledevices", "MobileID", argTargetId)

                ' Matches any name starting with "DeviceType.". Whatever follows the dot is
                ' ignored and the DeviceType column is always read.
                Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                    If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                        ' Shows the enum member name, or the digits when the stored value has no
                        ' member.
                        Return CType(dataSet.Tables(0).Rows(0).Item(0), MobileDeviceType).ToString()
                    End If
                End Using
                Return ""
            Else
                'Select at RANDOM from all the possible values instead
                Dim v As Array = System.Enum.GetValues(GetType(MobileDeviceType))
                Dim vCount As Integer = v.Length
                Dim r As New Random()
                Dim i As Integer = r.Next(0, vCount)

                Return CType(v.GetValue(i), MobileDeviceType).ToString
            End If
        ElseIf argColumnName.StartsWith("PropertyStatus.") Then
            'If user is previewing rather than script design we need to do some kind of translation on the preview data
            If argTargetId > 0 Then
                'Get ID from mobile device
                sqlStatement = String.Format("SELECT {0} FROM {1} WHERE {2} = {3};", "PropertyStatus", "mobiledevices", "MobileID", argTargetId)

                ' As with DeviceType, anything after "PropertyStatus." is ignored.
                Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
                    If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                        Return CType(dataSet.Tables(0).Rows(0).Item(0), MobilePropertyStatus).ToString()
                    End If
                End Using
                Return ""
            Else
                'Select at RANDOM from all the possible values instead
                Dim v As Array = System.Enum.GetValues(GetType(MobilePropertyStatus))
                Dim vCount As Integer = v.Length
                Dim r As New Random()
                ' Picks a uniform index over all MobilePropertyStatus members.
                Dim i As Integer = r.Next(0, vCount)

                Return CType(v.GetValue(i), MobilePropertyStatus).ToString
            End If
        Else
            ' The match is case-insensitive, so "IPAddress" and "ipaddress" both map to the ipaddr
            ' column.
            If argColumnName.ToLower = "ipaddress" Then
                'In mobiledeviceinfo the field name is ipaddr
                argColumnName = "ipaddr"
            End If
        End If

        ' Only letters, digits, underscore and dot may pass, because the name goes into the SQL
        ' unquoted. "mobiledevices.MobileID" passes, while "Name; DROP" returns "".
        If Not Regex.IsMatch(argColumnName, "^[A-Za-z0-9_.]+$") Then
            Return ""
        End If

        If argTargetId > 0 Then
            ' For column DeviceName and target 7 this builds: SELECT DeviceName FROM mobiledevices
            ' LEFT JOIN mobiledeviceinfo ON mobiledevices.MobileID = mobiledeviceinfo.MobileID
            ' WHERE mobiledevices.MobileID = 7;. A column that exists in both tables, like
            ' MobileID, must be passed table-qualified.
            sqlStatement = String.Format("SELECT {0} FROM {1} LEFT JOIN {2} ON {3} = {4} WHERE {5} = {6};", argColumnName, "mobiledevices", "mobiledeviceinfo", String.Format("{0}.{1}", "mobiledevices", "MobileID"), String.Format("{0}.{1}", "mobiledeviceinfo", "MobileID"), String.Format("{0}.{1}", "mobiledevices", "MobileID"), argTargetId)
        Else
            ' The format uses placeholders {0} to {4} only, so String.Format ignores the last two
            ' arguments. One random joined row supplies the preview.
            sqlStatement = String.Format("SELECT {0} FROM {1} LEFT JOIN {2} ON {3} = {4} ORDER BY RAND() LIMIT 1", argColumnName, "mobiledevices", "mobiledeviceinfo", String.Format("{0}.{1}", "mobiledevices", "MobileID"), String.Format("{0}.{1}", "mobiledeviceinfo", "MobileID"), String.Format("{0}.{1}", "mobiledevices", "MobileID"), argTargetId)
        End If

        Using dataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If dataSet IsNot Nothing AndAlso dataSet.Tables.Count > 0 AndAlso dataSet.Tables(0).Rows.Count > 0 Then
                ' A DBNull value comes back as "" through ToString.
                Return dataSet.Tables(0).Rows(0).Item(0).ToString
            End If
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' Rebuilds when the cache is Nothing or empty, or when doRefresh is True. Otherwise the same
    ''' dictionary instance is returned, so callers share it and any change they make is seen by
    ''' later calls.
    ''' </summary>
    Public Function GetObjectModelLookupInformation(Optional doRefresh As Boolean = False) As Dictionary(Of String, EvvaLinObjectModelInformation) Implements IManagedMobileDeviceRepository.GetObjectModelLookupInformation
        Dim clientRepoLookupInfo As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        Dim locationRepoLookupInfo As Dictionary(Of String, EvvaLinObjectModelInformation) = Nothing
        ' doRefresh is also passed to the client and location repositories below, so a refresh
        ' rebuilds their models too.
        If _mobileObjectModelLookup Is Nothing OrElse _mobileObjectModelLookup.Count = 0 OrElse doRefresh = True Then
            _mobileObjectModelLookup = Nothing
            _mobileObjectModelLookup = New Dictionary(Of String, EvvaLinObjectModelInformation)

            ' obj is the same dictionary as the cache field, not a copy, so every
            ' AddModelInformation call fills the cache directly.
            Dim obj As Dictionary(Of String, EvvaLinObjectModelInformation) = _mobileObjectModelLookup

            'Model Key|Model description|Aux (just empty string)|type of data|values allowed in EQ (comma separated)|joins required to look up for column wildcards (e.g. InstalledSoftware|InstalledSoftware.SoftwareId|ComputerId=ComputerInfo.ComputerId. ranslates to "LEFT JOIN InstalledSoftware ON InstalledSoftware.SoftwareId=ComputerInfo.ComputerId")|column to reference to tie the description to the data|a description of the column|Whether or not it's necessary to traverse to different collection nodes (future use)

            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.General.Name", "MobileDevice.General.Name", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.DeviceName", "Name of the Mobile Device", "")
            ' The equality values are key|text pairs joined by "||", so this list holds the pairs
            ' 0/Not In Use, 1/In Use, 2/Lost and 3/Stolen. The empty join argument means the
            ' column lives on MobileDevices itself.
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.EvvaLin.PropertyStatus", "MobileDevice.EvvaLin.PropertyStatus", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality, "FKVP:0|Not In Use||1|In Use||2|Lost||3|Stolen", "", "MobileDevices.PropertyStatus", "Whether the Device is in use", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Hardware.UniqueDeviceIdentifier", "MobileDevice.Hardware.UniqueDeviceIdentifier", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "", "MobileDevices.UDID", "Unique Identifier of the Device.", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Hardware.ModelName", "MobileDevice.Hardware.ModelName", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.ModelName", "Device Model (e.g. iPhone)", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Hardware.Model", "MobileDevice.Hardware.Model", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.Model", "Type of Model (e.g. Galaxy S4)", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Hardware.DeviceType", "MobileDevice.Hardware.DeviceType", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality, "FKVP:1|Phone||2|Tablet", "", "MobileDevices.DeviceType", "Type of Device (Phone or Tablet)", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Network.MacAddress", "MobileDevice.Network.MacAddress", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.Mac", "MAC Address of Device.", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.Network.LocalAddress", "MobileDevice.Network.LocalAddress", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeText, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.IPAddr", "IP Address of device, if available.", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.OS.Version.Full", "MobileDevice.OS.Version.Full", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeVersion, "", "MobileDeviceInfo|MobileDeviceInfo.MobileId=MobileDevices.MobileId", "MobileDeviceInfo.OsVersion", "Version of the OS on the device.", "")
            ManagedSqlHelpers.AddModelInformation(obj, "MobileDevice.OS.Type", "MobileDevice.OS.Type", "", EvvaLinObjectModelInformation.DataTypeEnum.TypeEquality, "FKVP:1|Android||2|iOS||3|Windows7", "", "MobileDevices.OSType", "Type of Operating System.", "")

            'Add client model lookup information
            clientRepoLookupInfo = CType(_context.Clients(), ManagedSqlClientRepository).GetObjectModelLookupInformation(doRefresh)
            ' The cast to ManagedSqlClientRepository throws InvalidCastException if the context
            ' returns another implementation.
            For Each model As String In clientRepoLookupInfo.Keys
                Dim modelInfo As EvvaLinObjectModelInformation = New EvvaLinObjectModelInformation
                ' The key and text prefixes are set on the object returned by Clone, not on the
                ' entry still held in the client repository's dictionary.
                modelInfo = CType(clientRepoLookupInfo.Item(model).Clone(), EvvaLinObjectModelInformation)
                modelInfo.ObjectModelKey = String.Format("MobileDevice.{0}", modelInfo.ObjectModelKey)
                modelInfo.ObjectModelText = String.Format("MobileDevice.{0}", modelInfo.ObjectModelText)
                ' Non-empty collection nodes get a "Client." prefix, so "Contacts" becomes
                ' "Client.Contacts". Empty ones stay empty.
                If modelInfo.CollectionNodes.Length > 0 Then
                    modelInfo.CollectionNodes = String.Format("Client.{0}", modelInfo.CollectionNodes)
                End If
                ' A client key "General.Name" is stored as "MobileDevice.General.Name". The
                ' indexer assignment overwrites any existing entry with that key instead of
                ' throwing, so a client model can replace a device model of the same name.
                obj(String.Format("MobileDevice.{0}", model)) = modelInfo
            Next model

            'Add location model lookup information
            locationRepoLookupInfo = CType(_context.Locations(), ManagedSqlLocationRepository).GetObjectModelLookupInformation(doRefresh)
            ' Merged after the client models, so a location model whose prefixed key matches one
            ' added earlier wins.
            For Each model As String In locationRepoLookupInfo.Keys
                Dim modelInfo As EvvaLinObjectModelInformation = New EvvaLinObjectModelInformation
                modelInfo = CType(locationRepoLookupInfo.Item(model).Clone(), EvvaLinObjectModelInformation)
                modelInfo.ObjectModelKey = String.Format("MobileDevice.{0}", modelInfo.ObjectModelKey)
                modelInfo.ObjectModelText = String.Format("MobileDevice.{0}", modelInfo.ObjectModelText)
                If modelInfo.CollectionNodes.Length > 0 Then
                    ' Location collection nodes get a "Location." prefix, the same way client
                    ' nodes get "Client.".
                    modelInfo.CollectionNodes = String.Format("Location.{0}", modelInfo.CollectionNodes)
                End If
                obj(String.Format("MobileDevice.{0}", model)) = modelInfo
            Next model
        End If
        ' The result is never Nothing once this method has run, though it is empty only if every
        ' source adds nothing.
        Return _mobileObjectModelLookup
    End Function
End Class
