Partial Public Class ManagedSqlComputerRepository
    Implements IManagedComputerRepository


    ''' <summary>
    ''' Reads every Drives row for one computer. Field(Of Integer) and Field(Of Boolean) throw on a
    ''' null cell, so DriveId, ComputerId, Size, Free, Missing, BackupFlag, SSD and INTERNAL must
    ''' never be null. Field(Of String) returns Nothing for a null cell.
    ''' </summary>
    Public Function GetAllInventoryDrives(computerId As Integer) As IList(Of IManagedComputerInventoryDrive) Implements IManagedComputerRepository.GetAllInventoryDrives
        Dim sqlStatement As String
        ' Created before the query, so a computer without drives gives an empty list.
        Dim drivesList As IList(Of IManagedComputerInventoryDrive) = New List(Of IManagedComputerInventoryDrive)

        ' The pieces are joined without spaces, giving text such as `INTERNAL`FROM and
        ' `Drives`WHERE. MySQL still separates these because each join point is a backtick-quoted
        ' name, so keep the quotes or add spaces when editing. computerId is an Integer, so only
        ' digits reach the WHERE text.
        sqlStatement = String.Format("SELECT `{0}`.`DriveId`,`{0}`.`ComputerId`,`{0}`.`Letter`,`{0}`.`Size`,`{0}`.`Free`,`{0}`.`FileSystem`,`{0}`.`Model`," +
                                     "`{0}`.`SmartStatus`,`{0}`.`Missing`,`{0}`.`Last_Date`,`{0}`.`VolumeName`,`{0}`.`BackupFlag`,`{0}`.`SSD`,`{0}`.`INTERNAL`" +
                                     "FROM `{0}`" +
                                     "WHERE `{0}`.`ComputerId` = {1}",
                                     "Drives",
                                     computerId.ToString())

        ' The DataSet is disposed when the loop ends.
        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each Row As DataRow In dataSet.Tables(0).Rows
                    Dim drive As New ManagedComputerDrive
                    With drive
                        ' Field(Of Integer) does not convert, unlike the CInt calls in the other
                        ' readers, so the cell must already hold an Integer.
                        .DriveID = Row.Field(Of Integer)("DriveId")
                        .ComputerID = Row.Field(Of Integer)("ComputerId")
                        ' Field(Of String) leaves Letter as Nothing for a null cell, whereas the
                        ' ToString readers give an empty string.
                        .Letter = Row.Field(Of String)("Letter")
                        ' Field(Of Integer) unboxes directly. If the column is stored as a wider
                        ' type, it throws InvalidCastException instead of converting.
                        .Size = Row.Field(Of Integer)("Size")
                        .Free = Row.Field(Of Integer)("Free")
                        .FileSystem = Row.Field(Of String)("FileSystem")
                        .Model = Row.Field(Of String)("Model")
                        .SmartStatus = Row.Field(Of String)("SmartStatus")
                        ' Field(Of Boolean) does not convert a numeric 0 or 1, so Missing, SSD and
                        ' INTERNAL must arrive as Boolean values.
                        .Missing = Row.Field(Of Boolean)("Missing")
                        ' Convert.ToDateTime throws on a null Last_Date.
                        .Last_Date = Convert.ToDateTime(Row.Item("Last_Date"))
                        .VolumeName = Row.Field(Of String)("VolumeName")
                        ' BackupFlag is read as an Integer, not as a Boolean.
                        .BackupFlag = Row.Field(Of Integer)("BackupFlag")
                        .SSD = Row.Field(Of Boolean)("SSD")
                        .Internal = Row.Field(Of Boolean)("INTERNAL")
                    End With
                    drivesList.Add(drive)
                Next
            End If
        End Using

        Return drivesList
    End Function

    ''' <summary>
    ''' Reads the twenty columns that SaveAllInventoryChassis writes, making one
    ''' ManagedComputerChassis for each inv_chassis row of the computer.
    ''' </summary>
    Public Function GetAllInventoryChassis(argComputerId As Integer) As IList(Of IManagedComputerInventoryChassis) Implements IManagedComputerRepository.GetAllInventoryChassis
        Dim sqlStatement As String
        Dim chassisList As IList(Of IManagedComputerInventoryChassis) = New List(Of IManagedComputerInventoryChassis)
        Dim whereCondition As String

        ' Produces text such as ComputerID=42. The argument is an Integer, so nothing but digits
        ' is added.
        whereCondition = String.Format("{0}={1}", "ComputerID", argComputerId)

        ' Each column name passed here must match the name read from the row below, because every
        ' field is looked up by name.
        sqlStatement = SqlHelper.BuildSelectStatement("inv_chassis",
                                                      whereCondition,
                                                      {"ComputerID",
                                                       "Manufacturer",
                                                       "ProductName",
                                                       "Version",
                                                       "SerialNumber",
                                                       "UUID",
                                                       "SKUNumber",
                                                       "Family",
                                                       "ChassisType",
                                                       "ChassisLock",
                                                       "AssetTag",
                                                       "HeightUnits",
                                                       "SystemBootState",
                                                       "PowerSupplyBootState",
                                                       "ThermalBootState",
                                                       "MBProduct",
                                                       "MBSerialNumber",
                                                       "MBVersion",
                                                       "MBManufacturer",
                                                       "DateUpdated"})

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim chassis As New ManagedComputerChassis
                    ' ComputerID is assigned from the raw cell.
                    chassis.ComputerId = row("ComputerID")
                    chassis.Manufacturer = row("Manufacturer").ToString
                    chassis.ProductName = row("ProductName").ToString
                    chassis.Version = row("Version").ToString
                    chassis.SerialNumber = row("SerialNumber").ToString
                    chassis.Uuid = row("UUID").ToString
                    chassis.SkuNumber = row("SKUNumber").ToString
                    chassis.Family = row("Family").ToString
                    ' ChassisType stays text, while the lock, height and boot states below are
                    ' converted to Integer.
                    chassis.ChassisType = row("ChassisType").ToString
                    ' CInt throws on a null cell. ToString turns a null text cell into an empty
                    ' string, so text fields never come back as Nothing.
                    chassis.ChassisLock = CInt(row("ChassisLock"))
                    chassis.AssetTag = row("AssetTag").ToString
                    ' HeightUnits and the three boot states also use CInt. SaveAllInventoryChassis
                    ' writes 0 for unset values, so rows it wrote stay readable here.
                    chassis.HeightUnits = CInt(row("HeightUnits"))
                    chassis.SystemBootState = CInt(row("SystemBootState"))
                    chassis.PowerSupplyBootState = CInt(row("PowerSupplyBootState"))
                    chassis.ThermalBootState = CInt(row("ThermalBootState"))
                    chassis.MbProduct = row("MBProduct").ToString
                    chassis.MbSerialNumber = row("MBSerialNumber").ToString
                    chassis.MbVersion = row("MBVersion").ToString
                    chassis.MbManufacturer = row("MBManufacturer").ToString
                    ' The date is turned into text and parsed back with CDate, so both steps use
                    ' the current culture. A null cell becomes "", and CDate throws on that.
                    chassis.DateUpdated = CDate(row("DateUpdated").ToString)

                    chassisList.Add(chassis)
                Next
            End If
        End Using

        Return chassisList
    End Function

    ''' <summary>
    ''' Reads the fifteen columns that SaveAllInventoryMemorySlots writes, making one slot object
    ''' per row.
    ''' </summary>
    Public Function GetAllInventoryMemorySlots(argComputerId As Integer) As IList(Of IManagedComputerInventoryMemorySlot) Implements IManagedComputerRepository.GetAllInventoryMemorySlots
        Dim sqlStatement As String
        Dim slotList As IList(Of IManagedComputerInventoryMemorySlot) = New List(Of IManagedComputerInventoryMemorySlot)
        Dim whereCondition As String

        ' argComputerId 42 gives ComputerID=42, so only digits can appear.
        whereCondition = String.Format("{0}={1}", "ComputerID", argComputerId)

        sqlStatement = SqlHelper.BuildSelectStatement("Inv_MemorySlots",
                                                      whereCondition,
                                                      {"SlotHandle",
                                                       "ComputerID",
                                                       "Name",
                                                       "Bank",
                                                       "FormFactor",
                                                       "TotalWidth",
                                                       "DataWidth",
                                                       "Size",
                                                       "MemoryType",
                                                       "Speed",
                                                       "Manufacturer",
                                                       "SerialNumber",
                                                       "PartNumber",
                                                       "AssetTag",
                                                       "DateUpdated"})

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim slot As New ManagedComputerMemorySlot
                    ' The property is spelled SlotHande, and SaveAllInventoryMemorySlots reads the
                    ' same property when it writes SlotHandle.
                    slot.SlotHande = row("SlotHandle")
                    slot.ComputerId = row("ComputerID")
                    slot.Name = row("Name").ToString
                    slot.Bank = row("Bank").ToString
                    ' The FormFactor codes are listed in the Computer.MemorySlots.FormFactor
                    ' search entry, where 5 is Chip.
                    slot.FormFactor = CInt(row("FormFactor"))
                    ' TotalWidth and DataWidth are in bits, and the IsECC search entry compares
                    ' them.
                    slot.TotalWidth = CInt(row("TotalWidth"))
                    slot.DataWidth = CInt(row("DataWidth"))
                    ' Size is in MB, matching the Computer.MemorySlots.Size.MB search entry.
                    slot.Size = CInt(row("Size"))
                    ' MemoryType codes are labelled by cim_memorytype in the
                    ' Computer.MemorySlots.Type entry.
                    slot.MemoryType = CInt(row("MemoryType"))
                    ' Speed is in MHz, the same column that the memory speed search entries
                    ' aggregate.
                    slot.Speed = CInt(row("Speed"))
                    slot.Manufacturer = row("Manufacturer").ToString
                    slot.SerialNumber = row("SerialNumber").ToString
                    slot.PartNumber = row("PartNumber").ToString
                    slot.AssetTag = row("AssetTag").ToString
                    ' DateUpdated makes the same culture-dependent text round trip as in the
                    ' chassis reader.
                    slot.DateUpdated = CDate(row("DateUpdated").ToString)

                    slotList.Add(slot)
                Next
            End If
        End Using

        Return slotList
    End Function

    ''' <summary>
    ''' The select list has no ComputerID column, so these process objects carry no computer id.
    ''' </summary>
    Public Function GetAllInventoryProcesses(argComputerId As Integer) As IList(Of IManagedComputerInventoryProcess) Implements IManagedComputerRepository.GetAllInventoryProcesses
        Dim sqlStatement As String
        Dim processesList As IList(Of IManagedComputerInventoryProcess) = New List(Of IManagedComputerInventoryProcess)
        Dim whereCondition As String

        ' argComputerId 42 gives ComputerID=42.
        whereCondition = String.Format("{0}={1}", "ComputerID", argComputerId)

        ' Eight Processes columns are read, and none of them is a date.
        sqlStatement = SqlHelper.BuildSelectStatement("Processes",
                                                      whereCondition,
                                                      {"Args",
                                                       "CPUTime",
                                                       "MemSize",
                                                       "Modules",
                                                       "Name",
                                                       "Priority",
                                                       "ProcID",
                                                       "ProcPath"})

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim process As New ManagedComputerProcess
                    process.Args = row("Args").ToString
                    ' CPUTime must be non-null and within Integer range.
                    process.CpuTime = CInt(row("CPUTime"))
                    ' CLng keeps memory sizes that are beyond Integer range.
                    process.MemSize = CLng(row("MemSize"))
                    ' Modules is stored as one colon-separated string, so "a.dll:b.dll" gives two
                    ' entries. An empty cell gives a list holding one empty string.
                    process.Modules = row("Modules").ToString.Split(":"c).ToList
                    process.Name = row("Name").ToString
                    process.Priority = CInt(row("Priority"))
                    ' ProcID must be non-null, because CInt throws on a null cell.
                    process.ProcId = CInt(row("ProcID"))
                    process.ProcPath = row("ProcPath").ToString

                    processesList.Add(process)
                Next
            End If
        End Using

        Return processesList
    End Function

    ''' <summary>
    ''' Reads the twenty-one columns that SaveAllInventoryProcessors writes, disabled processors
    ''' included. Enabled is mapped to IsEnabled rather than used as a filter, unlike the search
    ''' entries.
    ''' </summary>
    Public Function GetAllInventoryProcessors(argComputerId As Integer) As IList(Of IManagedComputerInventoryProcessor) Implements IManagedComputerRepository.GetAllInventoryProcessors
        Dim sqlStatement As String
        Dim processorList As IList(Of IManagedComputerInventoryProcessor) = New List(Of IManagedComputerInventoryProcessor)
        Dim whereCondition As String

        whereCondition = String.Format("{0}={1}", "ComputerID", argComputerId)

        sqlStatement = SqlHelper.BuildSelectStatement("Inv_processor",
                                                      whereCondition,
                                                      {"ProcessorHandle",
                                                       "ComputerID",
                                                       "Socket",
                                                       "Enabled",
                                                       "Family",
                                                       "Manufacturer",
                                                       "Speed",
                                                       "L1Cache",
                                                       "L2Cache",
                                                       "L3Cache",
                                                       "SerialNumber",
                                                       "PartNumber",
                                                       "Cores",
                                                       "Threads",
                                                       "64bit",
                                                       "Dep",
                                                       "Virutalization",
                                                       "PowerControl",
                                                       "HardwareThread",
                                                       "DateUpdated",
                                                       "Name"})

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim proc As New ManagedComputerProcessor
                    ' ProcessorHandle is assigned from the raw cell.
                    proc.ProcessorHandle = row("ProcessorHandle")
                    proc.ComputerId = row("ComputerID")
                    proc.Socket = row("Socket").ToString
                    ' CBool gives False for 0 and True for any other number. A null Enabled
                    ' throws.
                    proc.IsEnabled = CBool(row("Enabled"))
                    proc.Family = row("Family").ToString
                    proc.Manufacturer = row("Manufacturer").ToString
                    ' Speed is in MHz, the value the ClockSpeed.GHz entry divides by 1000.
                    proc.Speed = CInt(row("Speed"))
                    ' Cache sizes are in KB, as the L1Cache.KB search entries label them.
                    proc.L1Cache = CInt(row("L1Cache"))
                    proc.L2Cache = CInt(row("L2Cache"))
                    proc.L3Cache = CInt(row("L3Cache"))
                    proc.SerialNumber = row("SerialNumber").ToString
                    proc.PartNumber = row("PartNumber").ToString
                    proc.Cores = CInt(row("Cores"))
                    proc.Threads = CInt(row("Threads"))
                    ' Column names must match the table exactly, including 64bit and
                    ' Virutalization. CBool gives True for any non-zero number.
                    proc.Is64Bit = CBool(row("64bit"))
                    proc.IsDep = CBool(row("Dep"))
                    proc.IsVirtual = CBool(row("Virutalization"))
                    proc.HasPowerControl = CBool(row("PowerControl"))
                    proc.HadHardwareThreading = CBool(row("HardwareThread"))
                    ' DateUpdated makes the same culture-dependent text round trip as in the
                    ' chassis reader.
                    proc.DateUpdated = CDate(row("DateUpdated").ToString)
                    proc.Name = row("Name").ToString

                    processorList.Add(proc)
                Next
            End If
        End Using

        Return processorList
    End Function

    ''' <summary>
    ''' Reads seven Software columns. The single Size column, in bytes, produces both SizeKB and
    ''' SizeMB.
    ''' </summary>
    Public Function GetAllInventorySoftware(argComputerId As Integer) As IList(Of IManagedComputerSoftware) Implements IManagedComputerRepository.GetAllInventorySoftware
        Dim sqlStatement As String
        Dim softwareList As IList(Of IManagedComputerSoftware) = New List(Of IManagedComputerSoftware)
        Dim whereCondition As String

        whereCondition = String.Format("{0}={1}", "ComputerID", argComputerId)

        sqlStatement = SqlHelper.BuildSelectStatement("Software",
                                                      whereCondition,
                                                      {"DateInstalled",
                                                       "Location",
                                                       "Last_date",
                                                       "Size",
                                                       "Name",
                                                       "Uninstall",
                                                       "Version"})

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim software As New ManagedComputerSoftware
                    ' Convert.ToDateTime throws if DateInstalled or Last_date is null.
                    software.DateInstalled = Convert.ToDateTime(row.Item("DateInstalled"))
                    ' Location becomes InstallLocation, an empty string when null.
                    software.InstallLocation = row("Location").ToString
                    software.LastUpdate = Convert.ToDateTime(row.Item("Last_date"))
                    ' Size is in bytes. The / operator yields a Double, and CInt rounds half to
                    ' even: 1536 bytes is 1.5 KB and becomes 2, while 2560 bytes is 2.5 and also
                    ' becomes 2. CLng(row("Size")) reads byte counts beyond Integer range,
                    ' which ends at 2,147,483,647.
                    software.SizeKB = CInt(CLng(row("Size")) / 1024)
                    ' 157286400 / 1048576 gives 150 MB. Any size of 524288 bytes or less rounds to
                    ' 0.
                    software.SizeMB = CInt(CLng(row("Size")) / 1048576)
                    ' Name becomes SoftwareName, an empty string when null.
                    software.SoftwareName = row("Name").ToString
                    software.UninstallMethod = row("Uninstall").ToString
                    software.Version = row("Version").ToString

                    softwareList.Add(software)
                Next
            End If
        End Using

        Return softwareList
    End Function

    ''' <summary>
    ''' Devices for one computer. argComputerId is an Integer, so the formatted filter holds only
    ''' digits.
    ''' </summary>
    Public Function GetAllInventoryDevices(argComputerId As Integer) As IList(Of IManagedComptuerDevice) Implements IManagedComputerRepository.GetAllInventoryDevices
        Dim sqlStatement As String
        Dim deviceList As IList(Of IManagedComptuerDevice) = New List(Of IManagedComptuerDevice)

        ' argComputerId 42 gives '... where ComputerId=42'.
        sqlStatement = String.Format("SELECT PNPDeviceID,Name,DeviceType,DriverVersion,DriverDate,DriverName,DriverFile,Manufacturer,DateUpdated From Inv_Devices where ComputerId={0}", argComputerId)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim device As New ManagedComputerDevice
                    ' DataRow column lookup ignores case, so PNPDeviceId finds the selected
                    ' PNPDeviceID column.
                    device.PNPDeviceId = row("PNPDeviceId").ToString
                    device.Name = row("Name").ToString
                    device.DeviceType = row("DeviceType").ToString
                    device.DriverVersion = row("DriverVersion").ToString
                    ' DriverDate is assigned from the raw cell, so the property's type decides
                    ' what a null does.
                    device.DriverDate = row("DriverDate")
                    device.DriverName = row("DriverName").ToString
                    device.DriverFile = row("DriverFile").ToString
                    device.Manufacturer = row("Manufacturer").ToString
                    ' DateUpdated is also assigned from the raw cell.
                    device.DateUpdated = row("DateUpdated")
                    deviceList.Add(device)
                Next
            End If
        End Using

        Return deviceList
    End Function

    ''' <summary>
    ''' Builds one network card object for each Inv_NetworkCard row of the computer.
    ''' </summary>
    Public Function GetAllInventoryNetworkCards(argComputerId As Integer) As IList(Of IManagedComputerNetworkCard) Implements IManagedComputerRepository.GetAllInventoryNetworkCards
        Dim sqlStatement As String
        Dim netCardList As IList(Of IManagedComputerNetworkCard) = New List(Of IManagedComputerNetworkCard)

        ' argComputerId 42 gives '... where ComputerId=42'.
        sqlStatement = String.Format("SELECT PNPDeviceID,AdapterType,Mac,IPAddress,NetMask,Gateway,DateUpdated,Description,DHCPEnabled From Inv_NetworkCard where ComputerId={0}", argComputerId)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim netcard As New ManagedComputerNetworkCard
                    netcard.PNPDeviceId = row("PNPDeviceId").ToString
                    netcard.AdapterType = row("AdapterType").ToString
                    ' MAC finds the selected Mac column because the lookup ignores case.
                    netcard.MAC = row("MAC").ToString
                    netcard.IPAddress = row("IPAddress").ToString
                    netcard.NetMask = row("NetMask").ToString
                    netcard.Gateway = row("Gateway").ToString
                    netcard.DateUpdated = row("DateUpdated")
                    netcard.Description = row("Description").ToString
                    ' DHCPEnabled is assigned from the raw cell.
                    netcard.DHCPEnabled = row("DHCPEnabled")
                    netcard.DateUpdated = Convert.ToDateTime(row.Item("DateUpdated"))
                    netCardList.Add(netcard)
                Next
            End If
        End Using

        Return netCardList
    End Function

    ''' <summary>
    ''' Builds one video card object for each Inv_VideoCard row of the computer.
    ''' </summary>
    Public Function GetAllInventoryVideoCards(argComputerId As Integer) As IList(Of IManagedComputerVideoCard) Implements IManagedComputerRepository.GetAllInventoryVideoCards
        Dim sqlStatement As String
        Dim videoCardList As IList(Of IManagedComputerVideoCard) = New List(Of IManagedComputerVideoCard)

        sqlStatement = String.Format("SELECT PNPDeviceID,VideoProcessor,Mode,Memory,Architecture,MemoryType,AdapterDAC,BitsPerPixel,DateUpdated From Inv_VideoCard where ComputerId={0}", argComputerId)

        Using dataSet As DataSet = _sqlRepository.RetrieveDataSet(sqlStatement)
            If SqlHelper.IsDataSetPopulated(dataSet) Then
                For Each row As DataRow In dataSet.Tables(0).Rows
                    Dim vidcard As New ManagedComputerVideoCard
                    vidcard.PNPDeviceId = row("PNPDeviceId").ToString
                    vidcard.VideoProcessor = row("VideoProcessor").ToString
                    vidcard.Mode = row("Mode").ToString
                    ' Memory is kept as text.
                    vidcard.Memory = row("Memory").ToString
                    vidcard.Architecture = row("Architecture").ToString
                    vidcard.MemoryType = row("MemoryType").ToString
                    vidcard.AdapterDAC = row("AdapterDAC").ToString
                    ' BitsPerPixel is assigned from the raw cell.
                    vidcard.BitsPerPixel = row("BitsPerPixel")
                    vidcard.DateUpdated = row("DateUpdated")

                    videoCardList.Add(vidcard)
                Next
            End If
        End Using

        Return videoCardList
    End Function

    ''' <summary>
    ''' Replaces the computer's inv_chassis rows with one row per item of argList, in the columns
    ''' GetAllInventoryChassis reads. Unset numbers are written as 0 and an unset DateUpdated as
    ''' now. Returns the number of rows written.
    ''' </summary>
    Public Function SaveAllInventoryChassis(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryChassis)) As Integer Implements IManagedComputerRepository.SaveAllInventoryChassis
        ' Existing rows are deleted first, so an empty argList leaves the computer with no chassis
        ' rows. Each insert is a separate ExecuteStatement call. If one throws, the loop stops and
        ' the remaining items are not inserted.
        DeleteInventoryRows("inv_chassis", argComputerId)
        For Each chassis As IManagedComputerInventoryChassis In argList
            Dim helper As New SqlHelper("inv_chassis")
            ' ComputerID comes from argComputerId, not from the item, so every row is stored under
            ' argComputerId whatever the item carries.
            helper.AddQuickSetData("ComputerID", argComputerId, SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Manufacturer", chassis.Manufacturer, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("ProductName", chassis.ProductName, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Version", chassis.Version, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("SerialNumber", chassis.SerialNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("UUID", chassis.Uuid, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("SKUNumber", chassis.SkuNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Family", chassis.Family, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("ChassisType", chassis.ChassisType, SqlHelper.ColumnTypes.SqlText)
            ' GetValueOrDefault turns an unset value into 0, which GetAllInventoryChassis can read
            ' back with CInt.
            helper.AddQuickSetData("ChassisLock", chassis.ChassisLock.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("AssetTag", chassis.AssetTag, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("HeightUnits", chassis.HeightUnits.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("SystemBootState", chassis.SystemBootState.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("PowerSupplyBootState", chassis.PowerSupplyBootState.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("ThermalBootState", chassis.ThermalBootState.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("MBProduct", chassis.MbProduct, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("MBSerialNumber", chassis.MbSerialNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("MBVersion", chassis.MbVersion, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("MBManufacturer", chassis.MbManufacturer, SqlHelper.ColumnTypes.SqlText)
            ' The two-argument If uses DateUpdated when it has a value and Date.Now otherwise.
            helper.AddQuickSetData("DateUpdated", If(chassis.DateUpdated, Date.Now), SqlHelper.ColumnTypes.SqlDateTime)
            _sqlRepository.ExecuteStatement(helper.BuildQuickInsertSqlStatment(False, False))
        Next
        ' This is the count of argList, not a row count reported by the database.
        Return argList.Count
    End Function

    ''' <summary>
    ''' Replaces the computer's Inv_MemorySlots rows with one row per item of argList, in the
    ''' columns GetAllInventoryMemorySlots reads. Returns the number of rows written.
    ''' </summary>
    Public Function SaveAllInventoryMemorySlots(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryMemorySlot)) As Integer Implements IManagedComputerRepository.SaveAllInventoryMemorySlots
        ' The order is the same as in SaveAllInventoryChassis: delete first, then insert.
        DeleteInventoryRows("Inv_MemorySlots", argComputerId)
        For Each slot As IManagedComputerInventoryMemorySlot In argList
            Dim helper As New SqlHelper("Inv_MemorySlots")
            helper.AddQuickSetData("SlotHandle", slot.SlotHande, SqlHelper.ColumnTypes.SqlInteger)
            ' ComputerID comes from the argument, not from the slot.
            helper.AddQuickSetData("ComputerID", argComputerId, SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Name", slot.Name, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Bank", slot.Bank, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("FormFactor", slot.FormFactor.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("TotalWidth", slot.TotalWidth.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("DataWidth", slot.DataWidth.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            ' An unset Size is written as 0, which the IsInUse search entry reads as an empty
            ' slot.
            helper.AddQuickSetData("Size", slot.Size.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("MemoryType", slot.MemoryType.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Speed", slot.Speed.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Manufacturer", slot.Manufacturer, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("SerialNumber", slot.SerialNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("PartNumber", slot.PartNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("AssetTag", slot.AssetTag, SqlHelper.ColumnTypes.SqlText)
            ' An unset DateUpdated is written as the current time.
            helper.AddQuickSetData("DateUpdated", If(slot.DateUpdated, Date.Now), SqlHelper.ColumnTypes.SqlDateTime)
            _sqlRepository.ExecuteStatement(helper.BuildQuickInsertSqlStatment(False, False))
        Next
        ' This is the count of argList.
        Return argList.Count
    End Function

    ''' <summary>
    ''' Replaces the computer's Inv_processor rows with one row per item of argList, in the columns
    ''' GetAllInventoryProcessors reads. Returns the number of rows written.
    ''' </summary>
    Public Function SaveAllInventoryProcessors(argComputerId As Integer, argList As IList(Of IManagedComputerInventoryProcessor)) As Integer Implements IManagedComputerRepository.SaveAllInventoryProcessors
        ' The order is the same as in the other SaveAllInventory methods: delete first, then
        ' insert.
        DeleteInventoryRows("Inv_processor", argComputerId)
        For Each proc As IManagedComputerInventoryProcessor In argList
            Dim helper As New SqlHelper("Inv_processor")
            helper.AddQuickSetData("ProcessorHandle", proc.ProcessorHandle, SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("ComputerID", argComputerId, SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Name", proc.Name, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Socket", proc.Socket, SqlHelper.ColumnTypes.SqlText)
            ' GetValueOrDefault gives False for an unset flag, which is written with the integer
            ' column type.
            helper.AddQuickSetData("Enabled", proc.IsEnabled.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Family", proc.Family, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Manufacturer", proc.Manufacturer, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Speed", proc.Speed.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("L1Cache", proc.L1Cache.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("L2Cache", proc.L2Cache.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("L3Cache", proc.L3Cache.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("SerialNumber", proc.SerialNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("PartNumber", proc.PartNumber, SqlHelper.ColumnTypes.SqlText)
            helper.AddQuickSetData("Cores", proc.Cores.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Threads", proc.Threads.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            ' The 64bit column name starts with a digit and is passed to the helper as plain text.
            helper.AddQuickSetData("64bit", proc.Is64Bit.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Dep", proc.IsDep.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("Virutalization", proc.IsVirtual.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("PowerControl", proc.HasPowerControl.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("HardwareThread", proc.HadHardwareThreading.GetValueOrDefault(), SqlHelper.ColumnTypes.SqlInteger)
            helper.AddQuickSetData("DateUpdated", If(proc.DateUpdated, Date.Now), SqlHelper.ColumnTypes.SqlDateTime)
            _sqlRepository.ExecuteStatement(helper.BuildQuickInsertSqlStatment(False, False))
        Next
        ' This is the count of argList.
        Return argList.Count
    End Function

    ''' <summary>
    ''' Removes one computer's rows from an inventory table before a SaveAllInventory* rewrite.
    ''' </summary>
    Private Sub DeleteInventoryRows(argTable As String, argComputerId As Integer)
        ' Each SaveAllInventory caller passes a fixed table name.
        Dim helper As New SqlHelper(argTable)
        ' Every row with this ComputerID is removed, whatever the table.
        helper.AddQuickWhereData("ComputerID", argComputerId, SqlHelper.ColumnTypes.SqlInteger)
        _sqlRepository.ExecuteStatement(helper.BuildQuickDeleteSqlStatment(False))
    End Sub
End Class
