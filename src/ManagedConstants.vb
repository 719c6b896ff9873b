''' <summary>
''' Gathers the fixed values the rest of the program shares: integer codes for kinds of managed
''' objects, device types, products and ticket states; string names for database tables and their
''' columns; a list of operating system names; a culture; and help text for result data types.
''' Nearly every member is a Const, which the compiler copies into each calling assembly, so a
''' changed value reaches callers only after they are rebuilt. The one method, GetOperatingSystems,
''' builds a shared list on its first call under a lock and returns that same list to every later
''' caller. The integer kind codes and the ManagedTypeFlags enum line up by powers of two.
''' </summary>
Public NotInheritable Class ManagedConstants
    ''' <summary>
    ''' Kind codes run from 0 to 18 with no gaps, so a value can index a 19-slot array directly, and
    ''' any value below 0 or above 18 names no kind here. Each code n pairs with the
    ''' ManagedTypeFlags member whose value is 2 raised to n. For example, ManagedTypeSystem 0 pairs
    ''' with flag 1 and ManagedTypeProbe 4 pairs with flag 16.
    ''' </summary>
    Public Const ManagedTypeSystem As Integer = 0
    Public Const ManagedTypeComputer As Integer = 1
    Public Const ManagedTypeLocation As Integer = 2
    Public Const ManagedTypeClient As Integer = 3
    Public Const ManagedTypeProbe As Integer = 4
    ''' <summary>
    ''' Worked pairing: ManagedTypeNetworkDevice is 5, and shifting 1 left by 5 gives 32, the value
    ''' of ManagedTypeFlags.NetworkDevice. Likewise ManagedTypeMobileDevice 8 gives 256, which is
    ''' ManagedTypeFlags.MobileDevice.
    ''' </summary>
    Public Const ManagedTypeNetworkDevice As Integer = 5
    Public Const ManagedTypeTicket As Integer = 6
    Public Const ManagedTypeGroup As Integer = 7
    Public Const ManagedTypeMobileDevice As Integer = 8
    Public Const ManagedTypeVendor As Integer = 9
    Public Const ManagedTypeVendorProduct As Integer = 10
    Public Const ManagedTypePossibility As Integer = 11
    Public Const ManagedTypeOpportunity As Integer = 12
    Public Const ManagedTypeContact As Integer = 13
    Public Const ManagedTypeUser As Integer = 14
    Public Const ManagedTypeScript As Integer = 15
    Public Const ManagedTypePlugin As Integer = 16
    Public Const ManagedTypeService As Integer = 17
    Public Const ManagedTypeServiceBundle As Integer = 18

    ' Computer Types
    Public Const ComputerTypeServer As Integer = 0
    ''' <summary>
    ''' Computer type codes start at 0 with Server. The product codes further down put Workstation
    ''' at 1 and Server at 2, so no single offset turns one set into the other: Workstation matches
    ''' as 1 to 1, but Server goes from 0 to 2. Any conversion between them has to map each value on
    ''' its own.
    ''' </summary>
    Public Const ComputerTypeWorkstation As Integer = 1

    ' Mobile DeviceTypes
    Public Const MobileDeviceTypePhone As Integer = 1
    ''' <summary>
    ''' Mobile device type codes start at 1, so an Integer left at its default of 0 matches neither
    ''' phone nor tablet. Adding 2 gives the matching product code: phone 1 becomes
    ''' ManagedProductMobilePhone 3, and tablet 2 becomes ManagedProductMobileTablet 4.
    ''' </summary>
    Public Const MobileDeviceTypeTablet As Integer = 2

    ' Network Device type codes
    Public Const NetworkDeviceTypeGeneric As Integer = 0 ' Generic
    ''' <summary>
    ''' For codes 0 through 15, a network device type and its network product code differ by exactly
    ''' 7. Generic 0 lines up with ManagedProductNetworkDevice 7, Terminal 1 with
    ''' ManagedProductNetworkTerminal 8, Router 7 with 14, and UPS 15 with 22. Codes 16, 17 and 18
    ''' fall outside that rule, because 23 and above lie past the last product constant in this
    ''' class.
    ''' </summary>
    Public Const NetworkDeviceTypeTerminal As Integer = 1 ' Terminal
    Public Const NetworkDeviceTypePrinter As Integer = 2 ' Printer
    Public Const NetworkDeviceTypeComputer As Integer = 3 ' Computer
    Public Const NetworkDeviceTypeNASDisk As Integer = 4 ' NAS/Disk
    Public Const NetworkDeviceTypeVOIPDisk As Integer = 5 ' VOIP
    ''' <summary>
    ''' Several names here are spelled NetWork with a capital W. Visual Basic ignores case in
    ''' identifiers, so callers may write NetworkDeviceTypeRouter or NetWorkDeviceTypeRouter, and
    ''' both resolve to the same constant.
    ''' </summary>
    Public Const NetWorkDeviceTypeCameraScanner As Integer = 6 ' Camera/Scanner
    Public Const NetWorkDeviceTypeRouter As Integer = 7 ' Router
    Public Const NetworkDeviceTypeFirewall As Integer = 8 ' Firewall
    Public Const NetworkDeviceTypeBridge As Integer = 9 ' Bridge
    Public Const NetworkDeviceTypeSwitch As Integer = 10 ' Switch
    Public Const NetworkDeviceTypeWiFiAccessPoint As Integer = 11 ' WiFi Access Point
    Public Const NetWorkDeviceTypeMultimediaDevice As Integer = 12 ' Multimedia Device
    Public Const NetWorkDeviceTypeHomeAutomation As Integer = 13 ' HomeAutomation
    Public Const NetWorkDeviceTypePLC As Integer = 14 ' PLC
    Public Const NetWorkDeviceTypeUPS As Integer = 15 ' " UPS/Battery Backup"
    Public Const NetworkDeviceTypeHPILO As Integer = 16 ' HewlettPackard ILO
    Public Const NetworkDeviceTypeDRAC As Integer = 17 ' Dell Remote Access ILO
    Public Const NetworkDeviceTypeESX As Integer = 18 ' VMWare Management Interface

    ' Managed  Constants...
    Public Const ManagedProdcutWorkstation As Integer = 1
    ''' <summary>
    ''' Product codes run from 1 to 22 with no gaps and no zero, so 0 matches no product.
    ''' Workstation, server, the two mobile kinds and the two printer management kinds take 1
    ''' through 6. Network products begin at 7.
    ''' </summary>
    Public Const ManagedProductServer As Integer = 2
    Public Const ManagedProductMobilePhone As Integer = 3
    Public Const ManagedProductMobileTablet As Integer = 4
    Public Const ManagedProductPrinterManagementMono As Integer = 5
    Public Const ManagedProductPrinterManagementColor As Integer = 6

    ''' <summary>
    ''' From here to the end of the group, each network product code equals its network device type
    ''' code plus 7. For example, Switch is device type 10 and product 17, and WiFi Access Point is
    ''' device type 11 and product 18.
    ''' </summary>
    Public Const ManagedProductNetworkDevice As Integer = 7 ' Network Device Module
    Public Const ManagedProductNetworkTerminal As Integer = 8 ' Terminal
    Public Const ManagedProductNetworkPrinter As Integer = 9 ' Printer
    Public Const ManagedProductNetworkComputer As Integer = 10 ' Computer
    Public Const ManagedProductNetworkNASDisk As Integer = 11 ' NAS/Disk
    Public Const ManagedProductNetworkVOIPDevice As Integer = 12 ' VOIP
    Public Const ManagedProductNetworkCameraScanner As Integer = 13 ' Camera/Scanner
    Public Const ManagedProductNetworkRouter As Integer = 14 ' Router
    Public Const ManagedProductNetworkFirewall As Integer = 15 ' Firewall
    Public Const ManagedProductNetworkBridge As Integer = 16 ' Bridge
    Public Const ManagedProductNetworkSwitch As Integer = 17 ' Switch
    Public Const ManagedProductNetworkWiFiAccessPoint As Integer = 18 ' WiFi Access Point
    Public Const ManagedProductNetworkMultimediaDevice As Integer = 19 ' Multimedia Device
    Public Const ManagedProductNetworkHomeAutomation As Integer = 20 ' HomeAutomation
    Public Const ManagedProductNetworkPLC As Integer = 21 ' PLC
    Public Const ManagedProductNetworkUPS As Integer = 22 ' " UPS/Battery Backup"

    ' Ticket Status
    Public Const TicketStatusNew As Integer = 1
    ''' <summary>
    ''' Ticket status codes start at 1 and run to 6 with no gaps. An Integer left at its default of
    ''' 0 matches no status, and a range check of 1 to 6 covers every status defined here.
    ''' </summary>
    Public Const TicketStatusOpen As Integer = 2
    Public Const TicketStatusStalled As Integer = 3
    Public Const TicketStatusResolved As Integer = 4
    Public Const TicketStatusBilled As Integer = 5
    Public Const TicketStatusCombined As Integer = 6

    ' Namespace Constants
    Public Const TableAlertTemplate As String = "AlertTemplate"
    ''' <summary>
    ''' From here on, each group pairs a table name constant with one constant per column, and each
    ''' column constant is prefixed with the table constant's name. The strings are what count, not
    ''' the constant names, and several differ: TableAgents_LocationId holds "LocID", and
    ''' TableProduct holds "VendorProducts". Trace uses by the string value when matching stored
    ''' data.
    ''' </summary>
    Public Const TableAlertTemplate_AlertActionId As String = "AlertActionId"
    Public Const TableAlertTemplate_Name As String = "Name"
    Public Const TableAlertTemplate_Comment As String = "Comment"

    ' Agent namespace definitions
    Public Const TableAgents As String = "agents"
    ''' <summary>
    ''' Agent column strings mix casing and styles, such as "AgentID", "interval", "ContactId" and
    ''' "Last_Date". Where a store or a comparison treats case as significant, these exact strings
    ''' must be kept as written. "Where" is also a reserved word in SQL, so any SQL text built from
    ''' it has to quote it as an identifier.
    ''' </summary>
    Public Const TableAgents_AgentId As String = "AgentID"
    Public Const TableAgents_Name As String = "Name"
    Public Const TableAgents_LocationId As String = "LocID"
    Public Const TableAgents_ClientId As String = "ClientID"
    Public Const TableAgents_ComputerId As String = "ComputerID"
    Public Const TableAgents_DriveId As String = "DriveID"
    Public Const TableAgents_CheckAction As String = "CheckAction"
    Public Const TableAgents_AlertAction As String = "AlertAction"
    Public Const TableAgents_AlertMessage As String = "AlertMessage"
    Public Const TableAgents_ContactId As String = "ContactId"
    Public Const TableAgents_Interval As String = "interval"
    Public Const TableAgents_Where As String = "Where"
    Public Const TableAgents_What As String = "What"
    Public Const TableAgents_DataOut As String = "DataOut"
    ''' <summary>
    ''' The constant's name and its string are spelled differently, so a text search for this column
    ''' must look for "Comparor". Renaming the constant affects only its callers, while changing the
    ''' string changes which column it names.
    ''' </summary>
    Public Const TableAgents_Comparer As String = "Comparor" ''poor spelling
    Public Const TableAgents_DataIn As String = "DataIn"
    Public Const TableAgents_LastScan As String = "LastScan"
    Public Const TableAgents_LastFailed As String = "LastFailed"
    Public Const TableAgents_FailCount As String = "FailCount"
    Public Const TableAgents_IdField As String = "IDField"
    Public Const TableAgents_AlertStyle As String = "AlertStyle"
    Public Const TableAgents_Changed As String = "Changed"
    Public Const TableAgents_LastDate As String = "Last_Date"
    Public Const TableAgents_LastUser As String = "Last_User"
    Public Const TableAgents_ReportCategory As String = "ReportCategory"
    Public Const TableAgents_TicketCategory As String = "TicketCategory"
    Public Const TableAgents_Flags As String = "Flags"
    Public Const TableAgents_Guid As String = "GUID"
    Public Const TableAgents_AgentDefaultGuid As String = "AgentDefaultGUID"
    Public Const TableAgents_WarningCount As String = "WarningCount"
    Public Const TableAgents_DeviceId As String = "DeviceID"

    ' Alerts Field
    Public Const TableAlerts As String = "alerts"
    ''' <summary>
    ''' The alerts group spells the location column "LocationID", while the agents group's
    ''' LocationId constant holds "LocID". A constant from one table cannot stand in for the other
    ''' just because their suffixes match.
    ''' </summary>
    Public Const TableAlerts_AlertId As String = "AlertID"
    Public Const TableAlerts_ClientId As String = "ClientID"
    Public Const TableAlerts_LocationId As String = "LocationID"
    Public Const TableAlerts_ComputerId As String = "ComputerID"
    Public Const TableAlerts_AlertDate As String = "AlertDate"
    Public Const TableAlerts_Severity As String = "Severity"
    Public Const TableAlerts_Source As String = "Source"
    Public Const TableAlerts_Message As String = "Message"
    Public Const TableAlerts_AgentId As String = "AgentID"
    Public Const TableAlerts_FieldName As String = "FieldName"
    Public Const TableAlerts_DeviceId As String = "DeviceID"

    ' applicationwhitelist Field
    Public Const TableApplicationWhitelist As String = "applicationwhitelist"
    ''' <summary>
    ''' The whitelist and blacklist groups use identical column strings, "ID" and "Name". Code that
    ''' reads one table can read the other by swapping only the table constant.
    ''' </summary>
    Public Const TableApplicationWhitelist_ID As String = "ID"
    Public Const TableApplicationWhitelist_Name As String = "Name"

    'applicationblacklistTable
    Public Const TableApplicationBlackList As String = "applicationblacklist"
    Public Const TableApplicationBlackList_ID As String = "ID"
    Public Const TableApplicationBlackList_Name As String = "Name"

    Public Const TableComputerRoleDefs As String = "computerroledefinitions"
    ''' <summary>
    ''' "RoleDefinitionID" here has exactly the same string as
    ''' TableRoleDefinitions_RoleDefinitionId. "ComputerID" differs in the case of its last letter
    ''' from TableComputers_ComputerId, which holds "ComputerId".
    ''' </summary>
    Public Const TableComputerRoleDefs_ComputerId As String = "ComputerID"
    Public Const TableComputerRoleDefs_RoleDefinitionId As String = "RoleDefinitionID"
    Public Const TableComputerRoleDefs_SerialKey As String = "SerialKey"
    Public Const TableComputerRoleDefs_ProductKey As String = "ProductKey"
    Public Const TableComputerRoleDefs_CurrentlyDetected As String = "CurrentlyDetected"
    Public Const TableComputerRoleDefs_Type As String = "Type"

    ' Computers Fields and Data 
    Public Const TableComputers As String = "Computers"
    ''' <summary>
    ''' The computers group writes "ComputerId", "ClientId" and "LocationId" with a lower-case d,
    ''' unlike most groups, which end in "ID". The retired assets group repeats many of these column
    ''' strings, such as "BiosName", "LocalAddress" and "AssetTag", but writes "ComputerID" and
    ''' "ClientID".
    ''' </summary>
    Public Const TableComputers_ComputerId As String = "ComputerId"
    Public Const TableComputers_Name As String = "Name"
    Public Const TableComputers_TotalMemory As String = "TotalMemory"
    Public Const TableComputers_Flags As String = "Flags"
    Public Const TableComputers_ClientId As String = "ClientId"
    Public Const TableComputers_LocationId As String = "LocationId"
    Public Const TableComputers_BiosName As String = "BiosName"
    Public Const TableComputers_BiosFlash As String = "BiosFlash"
    Public Const TableComputers_BiosVer As String = "BiosVer"
    Public Const TableComputers_BiosMFG As String = "BiosMFG"
    Public Const TableComputers_AssetDate As String = "AssetDate"
    Public Const TableComputers_MAC As String = "MAC"
    Public Const TableComputers_LastUsername As String = "LastUsername"
    Public Const TableComputers_LocalAddress As String = "LocalAddress"
    Public Const TableComputers_RouterAddress As String = "RouterAddress"
    Public Const TableComputers_OS As String = "OS"
    Public Const TableComputers_Version As String = "Version"
    Public Const TableComputers_ServiceVersion As String = "ServiceVersion"
    Public Const TableComputers_Processors As String = "Processors"
    Public Const TableComputers_Comment As String = "Comment"
    Public Const TableComputers_ContactId As String = "ContactID"
    Public Const TableComputers_WarrantyEnd As String = "WarrantyEnd"
    Public Const TableComputers_AssetTag As String = "AssetTag"
    Public Const TableComputers_Domain As String = "Domain"
    Public Const TableComputers_DNSInfo As String = "DNSInfo"

    ' Commands
    Public Const TableCommands As String = "Commands"
    Public Const TableCommands_CmdID As String = "CmdID"
    ''' <summary>
    ''' "ComputerID" here ends in a capital D, unlike the "ComputerId" string in the computers
    ''' group. A case-sensitive join or lookup between the two must account for that.
    ''' </summary>
    Public Const TableCommands_ComputerID As String = "ComputerID"
    Public Const TableCommands_Command As String = "Command"
    Public Const TableCommands_Parameters As String = "Parameters"
    Public Const TableCommands_Status As String = "Status"
    Public Const TableCommands_Output As String = "Output"
    Public Const TableCommands_FastTalk As String = "FastTalk"
    Public Const TableCommands_DateUpdated As String = "DateUpdated"

    ' Info Center
    Public Const TableInfoCategory As String = "infocategory"
    Public Const TableInfoCategory_Id As String = "ID"
    Public Const TableInfoCategory_CategoryName As String = "CategoryName"
    Public Const TableInfoCategory_Related As String = "Related"
    Public Const TableInfoCategory_Keywords As String = "Keywords"
    Public Const TableInfoCategory_Description As String = "Description"
    Public Const TableInfoCategory_image As String = "image"
    Public Const TableInfoCategory_ListHide As String = "ListHide"

    ' Inventory Tables
    ' Chassis
    Public Const TableInvChassis As String = "inv_chassis"
    ''' <summary>
    ''' The chassis, memory slot and processor groups all name their machine column "ComputerID" and
    ''' their time column "DateUpdated". Their table strings differ in case: "inv_chassis" starts in
    ''' lower case, while "Inv_MemorySlots" and "Inv_processor" start in upper case.
    ''' </summary>
    Public Const TableInvChassis_ComputerID As String = "ComputerID"
    Public Const TableInvChassis_Manufacturer As String = "Manufacturer"
    Public Const TableInvChassis_ProductName As String = "ProductName"
    Public Const TableInvChassis_Version As String = "Version"
    Public Const TableInvChassis_SerialNumber As String = "SerialNumber"
    Public Const TableInvChassis_UUID As String = "UUID"
    Public Const TableInvChassis_SKUNumber As String = "SKUNumber"
    Public Const TableInvChassis_Family As String = "Family"
    Public Const TableInvChassis_ChassisType As String = "ChassisType"
    Public Const TableInvChassis_ChassisLock As String = "ChassisLock"
    Public Const TableInvChassis_AssetTag As String = "AssetTag"
    Public Const TableInvChassis_HeightUnits As String = "HeightUnits"
    Public Const TableInvChassis_SystemBootState As String = "SystemBootState"
    Public Const TableInvChassis_PowerSupplyBootState As String = "PowerSupplyBootState"
    Public Const TableInvChassis_ThermalBootState As String = "ThermalBootState"
    Public Const TableInvChassis_MBProduct As String = "MBProduct"
    Public Const TableInvChassis_MBSerialNumber As String = "MBSerialNumber"
    Public Const TableInvChassis_MBVersion As String = "MBVersion"
    Public Const TableInvChassis_MBManufacturer As String = "MBManufacturer"
    Public Const TableInvChassis_DateUpdated As String = "DateUpdated"

    ' MemorySlots
    Public Const TableInvMemorySlots As String = "Inv_MemorySlots"
    ''' <summary>
    ''' "SlotHandle" comes before "ComputerID" in this group. The processor group does the same with
    ''' "ProcessorHandle", so each inventory row of these two kinds carries its own handle column
    ''' along with the machine column.
    ''' </summary>
    Public Const TableInvMemorySlots_SlotHandle As String = "SlotHandle"
    Public Const TableInvMemorySlots_ComputerID As String = "ComputerID"
    Public Const TableInvMemorySlots_Name As String = "Name"
    Public Const TableInvMemorySlots_Bank As String = "Bank"
    Public Const TableInvMemorySlots_FormFactor As String = "FormFactor"
    Public Const TableInvMemorySlots_TotalWidth As String = "TotalWidth"
    Public Const TableInvMemorySlots_DataWidth As String = "DataWidth"
    Public Const TableInvMemorySlots_Size As String = "Size"
    Public Const TableInvMemorySlots_MemoryType As String = "MemoryType"
    Public Const TableInvMemorySlots_Speed As String = "Speed"
    Public Const TableInvMemorySlots_Manufacturer As String = "Manufacturer"
    Public Const TableInvMemorySlots_SerialNumber As String = "SerialNumber"
    Public Const TableInvMemorySlots_PartNumber As String = "PartNumber"
    Public Const TableInvMemorySlots_AssetTag As String = "AssetTag"
    Public Const TableInvMemorySlots_DateUpdated As String = "DateUpdated"

    ' Processor
    Public Const TableInvProcessor As String = "Inv_processor"
    Public Const TableInvProcessor_ProcessorHandle As String = "ProcessorHandle"
    Public Const TableInvProcessor_ComputerID As String = "ComputerID"
    Public Const TableInvProcessor_Socket As String = "Socket"
    Public Const TableInvProcessor_Enabled As String = "Enabled"
    Public Const TableInvProcessor_Family As String = "Family"
    Public Const TableInvProcessor_Manufacturer As String = "Manufacturer"
    Public Const TableInvProcessor_Speed As String = "Speed"
    Public Const TableInvProcessor_L1Cache As String = "L1Cache"
    Public Const TableInvProcessor_L2Cache As String = "L2Cache"
    Public Const TableInvProcessor_L3Cache As String = "L3Cache"
    Public Const TableInvProcessor_SerialNumber As String = "SerialNumber"
    Public Const TableInvProcessor_PartNumber As String = "PartNumber"
    Public Const TableInvProcessor_Cores As String = "Cores"
    Public Const TableInvProcessor_Threads As String = "Threads"
    ''' <summary>
    ''' The string starts with a digit and uses a lower-case b, while the constant name reads 64Bit.
    ''' Copy the string exactly rather than rebuilding it from the constant's name.
    ''' </summary>
    Public Const TableInvProcessor_64Bit As String = "64bit"
    Public Const TableInvProcessor_Dep As String = "Dep"
    Public Const TableInvProcessor_Virutalization As String = "Virutalization"
    Public Const TableInvProcessor_PowerControl As String = "PowerControl"
    Public Const TableInvProcessor_HardwareThread As String = "HardwareThread"
    Public Const TableInvProcessor_DateUpdated As String = "DateUpdated"
    Public Const TableInvProcessor_Name As String = "Name"


    ' RedirectorsTable 
    Public Const TableRedirector As String = "Redirector"
    ''' <summary>
    ''' "Group" is a reserved word in SQL, like the agents group's "Where". Any SQL text built from
    ''' TableRedirector_Group needs the name quoted as an identifier.
    ''' </summary>
    Public Const TableRedirector_RedirectorId As String = "RedirectorID"
    Public Const TableRedirector_UseProbe As String = "UseProbe"
    Public Const TableRedirector_Name As String = "Name"
    Public Const TableRedirector_Group As String = "Group"
    Public Const TableRedirector_Console As String = "Console"
    Public Const TableRedirector_Computer As String = "Computer"
    Public Const TableRedirector_Device As String = "Device"
    Public Const TableRedirector_Probe As String = "Probe"
    Public Const TableRedirector_Mac As String = "Mac"
    Public Const TableRedirector_Unix As String = "Unix"
    Public Const TableRedirector_Mobile As String = "Mobile"
    Public Const TableRedirector_Basic As String = "Basic"


    'Retired Assets Table
    Public Const TableRetiredAssets As String = "RetiredAssets"
    Public Const TableRetiredAssets_ID As String = "ID"
    Public Const TableRetiredAssets_ClientID As String = "ClientID"
    Public Const TableRetiredAssets_LocationID As String = "LocationID"
    Public Const TableRetiredAssets_Name As String = "Name"
    Public Const TableRetiredAssets_OS As String = "OS"
    Public Const TableRetiredAssets_WinDir As String = "WinDir"
    Public Const TableRetiredAssets_Version As String = "Version"
    Public Const TableRetiredAssets_BiosName As String = "BiosName"
    Public Const TableRetiredAssets_BiosVer As String = "BiosVer"
    Public Const TableRetiredAssets_BiosMFG As String = "BiosMFG"
    Public Const TableRetiredAssets_BiosFlash As String = "BiosFlash"
    Public Const TableRetiredAssets_USB As String = "USB"
    Public Const TableRetiredAssets_Tape As String = "Tape"
    Public Const TableRetiredAssets_Sound As String = "Sound"
    Public Const TableRetiredAssets_SCSI As String = "SCSI"
    Public Const TableRetiredAssets_Serial As String = "Serial"
    Public Const TableRetiredAssets_Parallel As String = "Parallel"
    Public Const TableRetiredAssets_Comment As String = "Comment"
    Public Const TableRetiredAssets_Memory As String = "Memory"
    Public Const TableRetiredAssets_Video As String = "Video"
    Public Const TableRetiredAssets_Processors As String = "Processors"
    Public Const TableRetiredAssets_Nic As String = "Nic"
    Public Const TableRetiredAssets_DNSInfo As String = "DNSInfo"
    Public Const TableRetiredAssets_LocalAddress As String = "LocalAddress"
    Public Const TableRetiredAssets_RouterAddress As String = "RouterAddress"
    Public Const TableRetiredAssets_Modems As String = "Modems"
    Public Const TableRetiredAssets_AssetTag As String = "AssetTag"
    ''' <summary>
    ''' "Assetdate" writes date in lower case, unlike the "AssetDate" string in the computers,
    ''' mobile device info and network device groups. A copy between those tables has to map the
    ''' names rather than reuse one string.
    ''' </summary>
    Public Const TableRetiredAssets_Assetdate As String = "Assetdate"
    Public Const TableRetiredAssets_RetiredDate As String = "RetiredDate"
    Public Const TableRetiredAssets_RetireComments As String = "RetireComments"
    Public Const TableRetiredAssets_ComputerID As String = "ComputerID"
    Public Const TableRetiredAssets_Password As String = "Password"

    ' RoleDefinitions Table
    Public Const TableRoleDefinitions As String = "roledefinitions"
    Public Const TableRoleDefinitions_RoleDefinitionId As String = "RoleDefinitionID"
    Public Const TableRoleDefinitions_RoleName As String = "RoleName"
    Public Const TableRoleDefinitions_RoleType As String = "RoleType"
    ''' <summary>
    ''' The constant name ends in Subtype, but the string is "RoleSubType" with a capital T. Since
    ''' Visual Basic ignores identifier case, only the string matters to anything that compares
    ''' column names.
    ''' </summary>
    Public Const TableRoleDefinitions_RoleSubtype As String = "RoleSubType"
    Public Const TableRoleDefinitions_DetectionString As String = "DetectionString"
    Public Const TableRoleDefinitions_ComparisonOperator As String = "ComparisonOperator"
    Public Const TableRoleDefinitions_ComparisonResult As String = "ComparisonResult"
    Public Const TableRoleDefinitions_SerialKeyString As String = "SerialKeyString"
    Public Const TableRoleDefinitions_ProductKeyString As String = "ProductKeyString"
    Public Const TableRoleDefinitions_RoleDetectionGuid As String = "RoleDetectionGuid"
    Public Const TableRoleDefinitions_IsRemote As String = "IsRemote"
    Public Const TableRoleDefinitions_SearchId As String = "SearchId"
    Public Const TableRoleDefinitions_IsSupport As String = "IsSupport"
    Public Const TableRoleDefinitions_ParentRoleDefinitionGuid As String = "ParentRoleDefinitionGuid"

    ''''''' Mobile Devices
    Public Const TableMobileDevices As String = "mobiledevices"
    ''' <summary>
    ''' TableMobileDevices_DeviceType and Tablemobiledeviceinfo_DeviceType both hold "DeviceType"
    ''' but belong to different tables. The table constant, not the column string, tells them apart.
    ''' The mobile device OSType constant holds "OsType".
    ''' </summary>
    Public Const TableMobileDevices_MobileId As String = "MobileID"
    Public Const TableMobileDevices_ClientId As String = "ClientID"
    Public Const TableMobileDevices_LocationId As String = "LocationID"
    Public Const TableMobileDevices_ContactId As String = "ContactID"
    Public Const TableMobileDevices_UDID As String = "UDID"
    Public Const TableMobileDevices_Password As String = "Password"
    Public Const TableMobileDevices_InstallId As String = "InstallId"
    Public Const TableMobileDevices_OSType As String = "OsType"
    Public Const TableMobileDevices_DeviceType As String = "DeviceType"
    Public Const TableMobileDevices_InternalFlags As String = "InternalFlags"
    Public Const TableMobileDevices_PropertyStatus As String = "PropertyStatus"
    Public Const TableMobileDevices_InternalStatus As String = "InternalStatus"

    ' Mobile Device Apps Constants
    Public Const TableMobileAndroidInstalledApps As String = "MobileAndroidInstalledApps"
    ''' <summary>
    ''' The Android and iOS installed-app groups use identical column strings, "MobileId", "AppId"
    ''' and "Entered". Code that writes one shape can target either platform by changing only the
    ''' table constant.
    ''' </summary>
    Public Const TableMobileAndroidInstalledApps_MobileId As String = "MobileId"
    Public Const TableMobileAndroidInstalledApps_AppId As String = "AppId"
    Public Const TableMobileAndroidInstalledApps_Entered As String = "Entered"

    Public Const TableMobileAndroidAppLookup As String = "MobileAndroidAppLookup"
    ''' <summary>
    ''' Both lookup groups share the strings "AppId", "AppName" and "AppVersion". "AppId" is also
    ''' the column string in the installed-app groups.
    ''' </summary>
    Public Const TableMobileAndroidAppLookup_AppId As String = "AppId"
    Public Const TableMobileAndroidAppLookup_AppName As String = "AppName"
    Public Const TableMobileAndroidAppLookup_AppVersion As String = "AppVersion"

    ' Mobile IOS Device Apps Constants
    Public Const TableMobileIosInstalledApps As String = "MobileIosInstalledApps"
    Public Const TableMobileIosInstalledApps_MobileId As String = "MobileId"
    Public Const TableMobileIosInstalledApps_AppId As String = "AppId"
    Public Const TableMobileIosInstalledApps_Entered As String = "Entered"

    Public Const TableMobileIosAppLookup As String = "MobileIosAppLookup"
    Public Const TableMobileIosAppLookup_AppId As String = "AppId"
    Public Const TableMobileIosAppLookup_AppName As String = "AppName"
    Public Const TableMobileIosAppLookup_AppVersion As String = "AppVersion"

    '''''''''' Mobile Device Information Table

    Public Const TableMobileDeviceInfo As String = "mobiledeviceinfo"
    ''' <summary>
    ''' These constants start with Tablemobiledeviceinfo in lower case, while the table constant is
    ''' TableMobileDeviceInfo. Visual Basic ignores identifier case, so writing
    ''' TableMobileDeviceInfo_MobileID refers to the same constant as the one declared here.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_MobileID As String = "MobileID"
    Public Const Tablemobiledeviceinfo_DeviceName As String = "DeviceName"
    Public Const Tablemobiledeviceinfo_TimeZone As String = "TimeZone"
    Public Const Tablemobiledeviceinfo_OsVersion As String = "OsVersion"
    Public Const Tablemobiledeviceinfo_TotalMemory As String = "TotalMemory"
    Public Const Tablemobiledeviceinfo_MemoryAvail As String = "MemoryAvail"
    Public Const Tablemobiledeviceinfo_MemoryWired As String = "MemoryWired"
    Public Const Tablemobiledeviceinfo_MemoryActive As String = "MemoryActive"
    Public Const Tablemobiledeviceinfo_MemoryInactive As String = "MemoryInactive"
    Public Const Tablemobiledeviceinfo_MemoryFreePhys As String = "MemoryFreePhys"
    ''' <summary>
    ''' The three internal disk columns appear here, and the external ones appear further down as
    ''' "ExtDiskTotal", "ExtDiskUsed" and "ExtDiskFree" with the same three-part pattern.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_DiskTotal As String = "DiskTotal"
    Public Const Tablemobiledeviceinfo_DiskUsed As String = "DiskUsed"
    Public Const Tablemobiledeviceinfo_DiskFree As String = "DiskFree"
    Public Const Tablemobiledeviceinfo_CpuType As String = "CpuType"
    Public Const Tablemobiledeviceinfo_CpuTotal As String = "CpuTotal"
    Public Const Tablemobiledeviceinfo_CpuUsed As String = "CpuUsed"
    Public Const Tablemobiledeviceinfo_CpuKernel As String = "CpuKernel"
    Public Const Tablemobiledeviceinfo_CpuNice As String = "CpuNice"
    Public Const Tablemobiledeviceinfo_CpuUser As String = "CpuUser"
    Public Const Tablemobiledeviceinfo_CpuIdle As String = "CpuIdle"
    Public Const Tablemobiledeviceinfo_CpuFreq As String = "CpuFreq"
    Public Const Tablemobiledeviceinfo_BatteryStatus As String = "BatteryStatus"
    Public Const Tablemobiledeviceinfo_BatteryLevel As String = "BatteryLevel"
    Public Const Tablemobiledeviceinfo_BatteryHealth As String = "BatteryHealth"
    Public Const Tablemobiledeviceinfo_CellTechnology As String = "CellTechnology"
    Public Const Tablemobiledeviceinfo_NetworkRoaming As String = "NetworkRoaming"
    Public Const Tablemobiledeviceinfo_VoiceRoamingEnabled As String = "VoiceRoamingEnabled"
    Public Const Tablemobiledeviceinfo_DataRoamingEnabled As String = "DataRoamingEnabled"
    Public Const Tablemobiledeviceinfo_BusFreq As String = "BusFreq"
    Public Const Tablemobiledeviceinfo_PasscodePresent As String = "PasscodePresent"
    Public Const Tablemobiledeviceinfo_PasscodeCompliant As String = "PasscodeCompliant"
    Public Const Tablemobiledeviceinfo_PasscodeProfileComp As String = "PasscodeProfileComp"
    Public Const Tablemobiledeviceinfo_ConfigClasses As String = "ConfigClasses"
    Public Const Tablemobiledeviceinfo_LastContact As String = "LastContact"
    Public Const Tablemobiledeviceinfo_LastInventory As String = "LastInventory"
    Public Const Tablemobiledeviceinfo_AssetDate As String = "AssetDate"
    Public Const Tablemobiledeviceinfo_MAC As String = "MAC"
    Public Const Tablemobiledeviceinfo_DateAdded As String = "DateAdded"
    Public Const Tablemobiledeviceinfo_Flags As String = "Flags"
    Public Const Tablemobiledeviceinfo_AppVersion As String = "AppVersion"
    Public Const Tablemobiledeviceinfo_CallState As String = "CallState"
    Public Const Tablemobiledeviceinfo_CellCid As String = "CellCid"
    Public Const Tablemobiledeviceinfo_CellLocation As String = "CellLocation"
    Public Const Tablemobiledeviceinfo_CellScramble As String = "CellScramble"
    Public Const Tablemobiledeviceinfo_BaseStation As String = "BaseStation"
    Public Const Tablemobiledeviceinfo_BaseStationLat As String = "BaseStationLat"
    Public Const Tablemobiledeviceinfo_BaseStationLong As String = "BaseStationLong"
    Public Const Tablemobiledeviceinfo_NetworkID As String = "NetworkID"
    Public Const Tablemobiledeviceinfo_SystemID As String = "SystemID"
    Public Const Tablemobiledeviceinfo_DataActivity As String = "DataActivity"
    Public Const Tablemobiledeviceinfo_DataState As String = "DataState"
    ''' <summary>
    ''' This string is "NetworkCountyIso", and a separate constant further down holds
    ''' "NetworkCountryIso". The two names differ by a single letter and name different columns, so
    ''' choose by the exact string.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_NetworkCountyIso As String = "NetworkCountyIso"
    Public Const Tablemobiledeviceinfo_NetworkOperator As String = "NetworkOperator"
    Public Const Tablemobiledeviceinfo_NetworkOperatorName As String = "NetworkOperatorName"
    Public Const Tablemobiledeviceinfo_NetworkType As String = "NetworkType"
    Public Const Tablemobiledeviceinfo_SimState As String = "SimState"
    Public Const Tablemobiledeviceinfo_HasIccCard As String = "HasIccCard"
    Public Const Tablemobiledeviceinfo_BuildVersion As String = "BuildVersion"
    Public Const Tablemobiledeviceinfo_ModelName As String = "ModelName"
    Public Const Tablemobiledeviceinfo_Model As String = "Model"
    Public Const Tablemobiledeviceinfo_ProductName As String = "ProductName"
    Public Const Tablemobiledeviceinfo_SerialNumber As String = "SerialNumber"
    Public Const Tablemobiledeviceinfo_IMEI As String = "IMEI"
    Public Const Tablemobiledeviceinfo_MEID As String = "MEID"
    Public Const Tablemobiledeviceinfo_ModemFirmwareVersion As String = "ModemFirmwareVersion"
    Public Const Tablemobiledeviceinfo_ICCID As String = "ICCID"
    Public Const Tablemobiledeviceinfo_BluetoothMAC As String = "BluetoothMAC"
    Public Const Tablemobiledeviceinfo_SIMOperatorName As String = "SIMOperatorName"
    Public Const Tablemobiledeviceinfo_SubscriberOperatorName As String = "SubscriberOperatorName"
    Public Const Tablemobiledeviceinfo_CarrierSettingsVersion As String = "CarrierSettingsVersion"
    Public Const Tablemobiledeviceinfo_PhoneNumber As String = "PhoneNumber"
    Public Const Tablemobiledeviceinfo_SubscriberMCC As String = "SubscriberMCC"
    Public Const Tablemobiledeviceinfo_SubscriberMNC As String = "SubscriberMNC"
    Public Const Tablemobiledeviceinfo_SIMMCC As String = "SIMMCC"
    Public Const Tablemobiledeviceinfo_SIMMNC As String = "SIMMNC"
    Public Const Tablemobiledeviceinfo_CurrentMCC As String = "CurrentMCC"
    Public Const Tablemobiledeviceinfo_CurrentMNC As String = "CurrentMNC"
    Public Const Tablemobiledeviceinfo_HardwareEncryptionCaps As String = "HardwareEncryptionCaps"
    Public Const Tablemobiledeviceinfo_DataInWiFi As String = "DataInWiFi"
    Public Const Tablemobiledeviceinfo_DataOutWiFi As String = "DataOutWiFi"
    Public Const Tablemobiledeviceinfo_DataInCell As String = "DataInCell"
    Public Const Tablemobiledeviceinfo_DataOutCell As String = "DataOutCell"
    Public Const Tablemobiledeviceinfo_Hostname As String = "Hostname"
    Public Const Tablemobiledeviceinfo_PublicIP As String = "PublicIP"
    Public Const Tablemobiledeviceinfo_DevSWVersion As String = "DevSWVersion"
    Public Const Tablemobiledeviceinfo_SimCountryIso As String = "SimCountryIso"
    Public Const Tablemobiledeviceinfo_SimOperator As String = "SimOperator"
    Public Const Tablemobiledeviceinfo_SubscriberID As String = "SubscriberID"
    Public Const Tablemobiledeviceinfo_Board As String = "Board"
    Public Const Tablemobiledeviceinfo_BootloaderVer As String = "BootloaderVer"
    Public Const Tablemobiledeviceinfo_Brand As String = "Brand"
    Public Const Tablemobiledeviceinfo_Cpu2Type As String = "Cpu2Type"
    Public Const Tablemobiledeviceinfo_DeviceType As String = "DeviceType"
    Public Const Tablemobiledeviceinfo_Fingerprint As String = "Fingerprint"
    Public Const Tablemobiledeviceinfo_Hardware As String = "Hardware"
    Public Const Tablemobiledeviceinfo_BuildHost As String = "BuildHost"
    Public Const Tablemobiledeviceinfo_Manufacturer As String = "Manufacturer"
    Public Const Tablemobiledeviceinfo_BuildTags As String = "BuildTags"
    Public Const Tablemobiledeviceinfo_BuildTime As String = "BuildTime"
    Public Const Tablemobiledeviceinfo_BuildType As String = "BuildType"
    Public Const Tablemobiledeviceinfo_BuildUser As String = "BuildUser"
    Public Const Tablemobiledeviceinfo_RotateDisplay As String = "RotateDisplay"
    Public Const Tablemobiledeviceinfo_AirplaneMode As String = "AirplaneMode"
    Public Const Tablemobiledeviceinfo_AlarmSound As String = "AlarmSound"
    Public Const Tablemobiledeviceinfo_AlwaysFinish As String = "AlwaysFinish"
    Public Const Tablemobiledeviceinfo_AutoTime As String = "AutoTime"
    Public Const Tablemobiledeviceinfo_BTDiscover As String = "BTDiscover"
    Public Const Tablemobiledeviceinfo_BTTimeout As String = "BTTimeout"
    Public Const Tablemobiledeviceinfo_DateFormat As String = "DateFormat"
    Public Const Tablemobiledeviceinfo_DimScreen As String = "DimScreen"
    Public Const Tablemobiledeviceinfo_DialTones As String = "DialTones"
    Public Const Tablemobiledeviceinfo_EndButton As String = "EndButton"
    Public Const Tablemobiledeviceinfo_HapticFeedback As String = "HapticFeedback"
    Public Const Tablemobiledeviceinfo_RingerMode As String = "RingerMode"
    Public Const Tablemobiledeviceinfo_NextAlarm As String = "NextAlarm"
    Public Const Tablemobiledeviceinfo_NotifySound As String = "NotifySound"
    Public Const Tablemobiledeviceinfo_Ringtone As String = "Ringtone"
    Public Const Tablemobiledeviceinfo_ScreenBrightness As String = "ScreenBrightness"
    Public Const Tablemobiledeviceinfo_ScreenBrightMode As String = "ScreenBrightMode"
    Public Const Tablemobiledeviceinfo_ScreenTimeout As String = "ScreenTimeout"
    Public Const Tablemobiledeviceinfo_SetupRun As String = "SetupRun"
    Public Const Tablemobiledeviceinfo_ShowCPUMeter As String = "ShowCPUMeter"
    Public Const Tablemobiledeviceinfo_SoundEffects As String = "SoundEffects"
    Public Const Tablemobiledeviceinfo_OnPluggedIn As String = "OnPluggedIn"
    Public Const Tablemobiledeviceinfo_AutoCaps As String = "AutoCaps"
    Public Const Tablemobiledeviceinfo_AutoPunctuate As String = "AutoPunctuate"
    Public Const Tablemobiledeviceinfo_AutoReplace As String = "AutoReplace"
    Public Const Tablemobiledeviceinfo_ShowPassword As String = "ShowPassword"
    Public Const Tablemobiledeviceinfo_HourMode12 As String = "HourMode12"
    Public Const Tablemobiledeviceinfo_Vibrate As String = "Vibrate"
    Public Const Tablemobiledeviceinfo_AlarmVol As String = "AlarmVol"
    Public Const Tablemobiledeviceinfo_HeadsetVol As String = "HeadsetVol"
    Public Const Tablemobiledeviceinfo_MusicVol As String = "MusicVol"
    Public Const Tablemobiledeviceinfo_NotifyVol As String = "NotifyVol"
    Public Const Tablemobiledeviceinfo_RingerVol As String = "RingerVol"
    Public Const Tablemobiledeviceinfo_SystemVol As String = "SystemVol"
    Public Const Tablemobiledeviceinfo_VoiceVol As String = "VoiceVol"
    Public Const Tablemobiledeviceinfo_WiFiSleep As String = "WiFiSleep"
    ''' <summary>
    ''' DNS1 and DNS2 are two separate columns for a first and a second entry. Gateway, IPAddr and
    ''' NetMask follow as separate columns too, with UseStaticIP beside them.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_DNS1 As String = "DNS1"
    Public Const Tablemobiledeviceinfo_DNS2 As String = "DNS2"
    Public Const Tablemobiledeviceinfo_Gateway As String = "Gateway"
    Public Const Tablemobiledeviceinfo_IPAddr As String = "IPAddr"
    Public Const Tablemobiledeviceinfo_NetMask As String = "NetMask"
    Public Const Tablemobiledeviceinfo_UseStaticIP As String = "UseStaticIP"
    Public Const Tablemobiledeviceinfo_Accessibility As String = "Accessibility"
    Public Const Tablemobiledeviceinfo_BackgroundData As String = "BackgroundData"
    Public Const Tablemobiledeviceinfo_BluetoothEnabled As String = "BluetoothEnabled"
    Public Const Tablemobiledeviceinfo_InputMethod As String = "InputMethod"
    Public Const Tablemobiledeviceinfo_Provisioned As String = "Provisioned"
    Public Const Tablemobiledeviceinfo_HTTPProxy As String = "HTTPProxy"
    Public Const Tablemobiledeviceinfo_NonMarketApps As String = "NonMarketApps"
    Public Const Tablemobiledeviceinfo_LockPattern As String = "LockPattern"
    Public Const Tablemobiledeviceinfo_LockPatternTactile As String = "LockPatternTactile"
    Public Const Tablemobiledeviceinfo_LockPatternVisible As String = "LockPatternVisible"
    Public Const Tablemobiledeviceinfo_USBEnabled As String = "USBEnabled"
    Public Const Tablemobiledeviceinfo_DHCPRetryCount As String = "DHCPRetryCount"
    Public Const Tablemobiledeviceinfo_WiFiNotification As String = "WiFiNotification"
    Public Const Tablemobiledeviceinfo_WiFiKept As String = "WiFiKept"
    Public Const Tablemobiledeviceinfo_WiFiEnabled As String = "WiFiEnabled"
    Public Const Tablemobiledeviceinfo_WiFiWatchdog As String = "WiFiWatchdog"
    Public Const Tablemobiledeviceinfo_ExtDiskTotal As String = "ExtDiskTotal"
    Public Const Tablemobiledeviceinfo_ExtDiskUsed As String = "ExtDiskUsed"
    Public Const Tablemobiledeviceinfo_ExtDiskFree As String = "ExtDiskFree"
    Public Const Tablemobiledeviceinfo_CameraDisabled As String = "CameraDisabled"
    ''' <summary>
    ''' The group from FailedAttempts through PassQuality holds one column per passcode rule. The
    ''' MinPass columns each name a separate character class: letters, lower case, non-letters,
    ''' numerals, symbols and upper case.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_FailedAttempts As String = "FailedAttempts"
    Public Const Tablemobiledeviceinfo_MaxFailedAttempts As String = "MaxFailedAttempts"
    Public Const Tablemobiledeviceinfo_MaxLockTime As String = "MaxLockTime"
    Public Const Tablemobiledeviceinfo_PassExpiration As String = "PassExpiration"
    Public Const Tablemobiledeviceinfo_PassTimeout As String = "PassTimeout"
    Public Const Tablemobiledeviceinfo_PassHistoryLength As String = "PassHistoryLength"
    Public Const Tablemobiledeviceinfo_MinPassLength As String = "MinPassLength"
    Public Const Tablemobiledeviceinfo_MinPassLetters As String = "MinPassLetters"
    Public Const Tablemobiledeviceinfo_MinPassLower As String = "MinPassLower"
    Public Const Tablemobiledeviceinfo_MinPassNonLetter As String = "MinPassNonLetter"
    Public Const Tablemobiledeviceinfo_MinPassNumeric As String = "MinPassNumeric"
    Public Const Tablemobiledeviceinfo_MinPassSymbols As String = "MinPassSymbols"
    Public Const Tablemobiledeviceinfo_MinPassUpper As String = "MinPassUpper"
    Public Const Tablemobiledeviceinfo_PassQuality As String = "PassQuality"
    Public Const Tablemobiledeviceinfo_StorageEncryption As String = "StorageEncryption"
    ''' <summary>
    ''' This is the "NetworkCountryIso" column, distinct from the "NetworkCountyIso" column declared
    ''' earlier in this group. Writing to one leaves the other unchanged.
    ''' </summary>
    Public Const Tablemobiledeviceinfo_NetworkCountryIso As String = "NetworkCountryIso"
    Public Const Tablemobiledeviceinfo_DataPlanBillingDate As String = "DataPlanBillingDate"
    Public Const Tablemobiledeviceinfo_DataPlanCap As String = "DataPlanCap"
    Public Const Tablemobiledeviceinfo_ActiveNetwork As String = "ActiveNetwork"
    Public Const Tablemobiledeviceinfo_CurrentAgentVersion As String = "CurrentAgentVersion"
    Public Const Tablemobiledeviceinfo_FriendlyName As String = "FriendlyName"

    'NetworkDevices
    Public Const TableNetworkDevices As String = "NetworkDevices"
    ''' <summary>
    ''' Network device columns write "DeviceId" with a lower-case d, while the agents and alerts
    ''' groups write "DeviceID". A case-sensitive match across these tables has to handle both
    ''' forms.
    ''' </summary>
    Public Const TableNetworkDevices_DeviceId As String = "DeviceId"
    Public Const TableNetworkDevices_Name As String = "Name"
    Public Const TableNetworkDevices_LocationId As String = "LocationId"
    Public Const TableNetworkDevices_AssetDate As String = "AssetDate"
    Public Const TableNetworkDevices_MAC As String = "MAC"
    Public Const TableNetworkDevices_LastContact As String = "LastContact"
    Public Const TableNetworkDevices_IPAddress As String = "IPAddress"
    Public Const TableNetworkDevices_OS As String = "OS"
    Public Const TableNetworkDevices_DeviceType As String = "DeviceType"
    Public Const TableNetworkDevices_ManufacturerName As String = "ManufacturerName"
    Public Const TableNetworkDevices_Sync As String = "Sync"
    Public Const TableNetworkDevices_ModelName As String = "ModelName"
    Public Const TableNetworkDevices_OpenPorts As String = "OpenPorts"


    ' Permissions table
    Public Const TablePermissions As String = "Permissions"
    Public Const TablePermissions_PermId As String = "PermID"
    Public Const TablePermissions_ClassID As String = "ClassID"
    Public Const TablePermissions_Permission As String = "Permission"

    ' Possibilities Table
    Public Const TablePossibilities As String = "Possibilities"
    Public Const TablePossibilities_PossibilityId As String = "PossibilityId"
    Public Const TablePossibilities_TargetType As String = "TargetType"
    Public Const TablePossibilities_TargetId As String = "TargetId"
    Public Const TablePossibilities_LastUpdate As String = "LastUpdate"
    Public Const TablePossibilities_ProductId As String = "ProductId"
    Public Const TablePossibilities_Importance As String = "Importance"
    Public Const TablePossibilities_Quantity As String = "Quantity"
    Public Const TablePossibilities_PossibilityName As String = "PossibilityName"
    Public Const TablePossibilities_PossibilityText As String = "PossibilityText"
    Public Const TablePossibilities_LastQuoteId As String = "LastQuoteId"
    Public Const TablePossibilities_LastQuoteDate As String = "LastQuoteDate"
    Public Const TablePossibilities_LastQuotePrice As String = "LastQuotePrice"
    Public Const TablePossibilities_LastQuoteQuantity As String = "LastQuoteQuantity"

    ' Product Table
    Public Const TableProduct As String = "VendorProducts"
    ''' <summary>
    ''' The product table constant holds "VendorProducts". Its "ProductId" and "LastUpdate" strings
    ''' match the possibilities group exactly, and "VendorId" matches TableVendor_VendorId.
    ''' </summary>
    Public Const TableProduct_ProductId As String = "ProductId"
    Public Const TableProduct_VendorId As String = "VendorId"
    Public Const TableProduct_ProductName As String = "ProductName"
    Public Const TableProduct_ProductDescription As String = "ProductDescription"
    Public Const TableProduct_Price As String = "Price"
    Public Const TableProduct_ProductSku As String = "ProductSku"
    Public Const TableProduct_LastUpdate As String = "LastUpdate"
    Public Const TableProduct_ProductType As String = "ProductType"

    ' GLobal Parameters
    Public Const TableProperties As String = "Properties"
    Public Const TableProperties_Name As String = "Name"
    Public Const TableProperties_Value As String = "Value"

    ' Vendor Table
    Public Const TableVendor As String = "Vendors"
    Public Const TableVendor_VendorId As String = "VendorId"
    Public Const TableVendor_VendorName As String = "VendorName"
    Public Const TableVendor_VendorUrl As String = "VendorUrl"
    Public Const TableVendor_VendorWeight As String = "VendorWeight"
    Public Const TableVendor_VendorGuid As String = "VendorGuid"

    ' Opportunity Table
    Public Const TableOpportunity As String = "Opportunities"
    Public Const TableOpportunity_OpportunityId As String = "OpportunityId"
    Public Const TableOpportunity_OpportunityData As String = "OpportunityData"
    Public Const TableOpportunity_OpportunityStatus As String = "OpportunityStatus"
    Public Const TableOpportunity_ExternalId As String = "ExternalId"

    ' Client Table
    Public Const TableClient As String = "Clients"
    ''' <summary>
    ''' The constant TableClient_Zipcode holds "Zip". Clients write "ExternalID", while the
    ''' opportunity and ticket groups write "ExternalId".
    ''' </summary>
    Public Const TableClient_ClientId As String = "ClientID"
    Public Const TableClient_ExternalId As String = "ExternalID"
    Public Const TableClient_Guid As String = "GUID"
    Public Const TableClient_Name As String = "Name"
    Public Const TableClient_FirstName As String = "FirstName"
    Public Const TableClient_LastName As String = "LastName"
    Public Const TableClient_Company As String = "Company"
    Public Const TableClient_Address1 As String = "Address1"
    Public Const TableClient_Address2 As String = "Address2"
    Public Const TableClient_City As String = "City"
    Public Const TableClient_State As String = "State"
    Public Const TableClient_Zipcode As String = "Zip"
    Public Const TableClient_Country As String = "Country"
    Public Const TableClient_Phone As String = "Phone"
    Public Const TableClient_Fax As String = "Fax"
    Public Const TableClient_Comment As String = "Comment"
    Public Const TableClient_Permissions As String = "Permissions"
    Public Const TableClient_LastDate As String = "Last_Date"
    Public Const TableClient_LastUser As String = "Last_User"
    Public Const TableClient_SupportMins As String = "SupportMins"
    Public Const TableClient_Flags As String = "Flags"
    Public Const TableClient_Score As String = "Score"

    ' Contacts 
    Public Const TableContacts As String = "contacts"
    ''' <summary>
    ''' Contacts write "Firstname" with a lower-case n, while clients write "FirstName". The
    ''' constant names also keep underscores, as in TableContacts_Last_Date, unlike other groups'
    ''' LastDate constants, which hold the same "Last_Date" string.
    ''' </summary>
    Public Const TableContacts_ContactID As String = "ContactID"
    Public Const TableContacts_LocationID As String = "LocationID"
    Public Const TableContacts_ClientID As String = "ClientID"
    Public Const TableContacts_Firstname As String = "Firstname"
    Public Const TableContacts_LastName As String = "LastName"
    Public Const TableContacts_Address1 As String = "Address1"
    Public Const TableContacts_Address2 As String = "Address2"
    Public Const TableContacts_City As String = "City"
    Public Const TableContacts_State As String = "State"
    Public Const TableContacts_Zip As String = "Zip"
    Public Const TableContacts_Phone As String = "Phone"
    Public Const TableContacts_Cell As String = "Cell"
    Public Const TableContacts_Fax As String = "Fax"
    Public Const TableContacts_Pager As String = "Pager"
    Public Const TableContacts_Email As String = "Email"
    Public Const TableContacts_Emailpassword As String = "Emailpassword"
    Public Const TableContacts_MSN As String = "MSN"
    Public Const TableContacts_AIM As String = "AIM"
    Public Const TableContacts_ICQ As String = "ICQ"
    Public Const TableContacts_NetBiosName As String = "NetBiosName"
    Public Const TableContacts_Last_Date As String = "Last_Date"
    Public Const TableContacts_Last_User As String = "Last_User"
    Public Const TableContacts_ExternalID As String = "ExternalID"
    Public Const TableContacts_GUID As String = "GUID"
    Public Const TableContacts_password As String = "password"
    Public Const TableContacts_WebSecurity As String = "WebSecurity"
    Public Const TableContacts_PWSetFlag As String = "PWSetFlag"
    Public Const TableContacts_ContactFlags As String = "ContactFlags"

    ' Ticket Table
    Public Const TableTickets As String = "Tickets"
    Public Const TableTickets_TicketId As String = "TicketId"
    Public Const TableTickets_ClientId As String = "ClientId"
    Public Const TableTickets_ProjectId As String = "ProjectId"
    Public Const TableTickets_ComputerId As String = "ComputerId"
    Public Const TableTickets_Status As String = "Status"
    Public Const TableTickets_Subject As String = "Subject"
    Public Const TableTickets_Time As String = "Time"
    Public Const TableTickets_Priority As String = "Priority"
    Public Const TableTickets_UserID As String = "UserID"
    Public Const TableTickets_DueDate As String = "DueDate"
    Public Const TableTickets_StartedDate As String = "StartedDate"
    Public Const TableTickets_ContactDate As String = "ContactDate"
    Public Const TableTickets_UpdateDate As String = "UpdateDate"
    Public Const TableTickets_RequestorEmail As String = "RequestorEmail"
    Public Const TableTickets_CCEmail As String = "CCEmail"
    Public Const TableTickets_Level As String = "Level"
    Public Const TableTickets_Category As String = "Category"
    Public Const TableTickets_LocationId As String = "LocationId"
    Public Const TableTickets_ExternalId As String = "ExternalId"
    Public Const TableTickets_MonitorId As String = "MonitorId"
    Public Const TableTickets_GroupId As String = "GroupId"
    Public Const TableTickets_GUID As String = "GUID"

    ' Ticket Data Table
    Public Const TableTicketData As String = "TicketData"
    ''' <summary>
    ''' "TicketId" matches the ticket group's string exactly. "UserId" here differs in case from the
    ''' ticket group's "UserID".
    ''' </summary>
    Public Const TableTicketData_TicketDataId As String = "TicketDataId"
    Public Const TableTicketData_TicketId As String = "TicketId"
    Public Const TableTicketData_DataType As String = "DataType"
    Public Const TableTicketData_Data As String = "Data"
    Public Const TableTicketData_Attachment As String = "Attachment"
    Public Const TableTicketData_Address As String = "Address"
    Public Const TableTicketData_UserId As String = "UserId"
    Public Const TableTicketData_TicketDataDate As String = "TicketDataDate"

    'Ticketstatustable
    Public Const TableTicketStatus As String = "TicketStatus"
    ''' <summary>
    ''' The table and one of its columns share the string "TicketStatus". Any reference built from
    ''' these names needs the table qualifier to say which one is meant.
    ''' </summary>
    Public Const TableTicketStatus_TicketStatusId As String = "TicketStatusId"
    Public Const TableTicketStatus_TicketStatus As String = "TicketStatus"

    'PrioritReportType
    Public Const TableTicketPriority As String = "TicketPriority"
    ''' <summary>
    ''' "Priority" here is the same string as TableTickets_Priority. "Name" is the only other column
    ''' in this group.
    ''' </summary>
    Public Const TableTicketPriority_Priority As String = "Priority"
    Public Const TableTicketPriority_Name As String = "Name"

    'Enums
    Public Enum ContactFlags
        ''' <summary>
        ''' Each member is a separate bit, so the two can be combined: 3 means both Managed and
        ''' Deactivated. Test for one flag with And. For example, 3 And Deactivated gives 2, which
        ''' is not zero.
        ''' </summary>
        Managed = 1
        Deactivated = 2
    End Enum

    ''' <summary>
    ''' Each member is 2 raised to the matching ManagedType code, so kinds combine with Or. For
    ''' example, Computer Or MobileDevice gives 2 + 256 = 258, and 258 And Computer gives 2, which
    ''' marks Computer as present. No Flags attribute is applied, so ToString on 258 returns "258"
    ''' rather than member names. The Integer base leaves room for bits up to 2 raised to 30.
    ''' </summary>
    Public Enum ManagedTypeFlags
        System = 1
        Computer = 2
        Location = 4
        Client = 8
        Probe = 16
        NetworkDevice = 32
        Ticket = 64
        Group = 128
        MobileDevice = 256
        Vendor = 512
        VendorProduct = 1024
        Possibility = 2048
        Opportunity = 4096
        Contact = 8192
        User = 16384
        Script = 32768
        Plugin = 65536
        Service = 131072
        ''' <summary>
        ''' 262144 is 2 raised to 18, matching ManagedTypeServiceBundle 18, the highest kind code. A
        ''' new kind 19 would take 524288 to keep the pairing.
        ''' </summary>
        ServiceBundle = 262144
    End Enum


    ' Processes Table
    Public Const TableProcesses As String = "Processes"
    Public Const TableProcesses_ComputerID As String = "ComputerID"
    Public Const TableProcesses_Args As String = "Args"
    Public Const TableProcesses_CPUTime As String = "CPUTime"
    Public Const TableProcesses_MemSize As String = "MemSize"
    Public Const TableProcesses_Modules As String = "Modules"
    Public Const TableProcesses_Name As String = "Name"
    Public Const TableProcesses_Priority As String = "Priority"
    Public Const TableProcesses_ProcID As String = "ProcID"
    Public Const TableProcesses_ProcPath As String = "ProcPath"

    'SoftwareTable
    Public Const TableSoftware As String = "Software"
    Public Const TableSoftware_ComputerID As String = "ComputerID"
    Public Const TableSoftware_DateInstalled As String = "DateInstalled"
    Public Const TableSoftware_Location As String = "Location"
    ''' <summary>
    ''' "Last_date" has a lower-case d, unlike the "Last_Date" strings in the agents, clients and
    ''' contacts groups.
    ''' </summary>
    Public Const TableSoftware_Last_date As String = "Last_date"
    Public Const TableSoftware_Size As String = "Size"
    Public Const TableSoftware_Name As String = "Name"
    Public Const TableSoftware_Uninstall As String = "Uninstall"
    Public Const TableSoftware_Version As String = "Version"

    ' Define table for product versions
    Public Const TableProductVersionControl As String = "ProductVersionControl"
    Public Const TableProductVersionControl_LTProductKey As String = "LTProductKey"
    ''' <summary>
    ''' The constant name ends in Version, but the string is "LatestVersion". Searching for the
    ''' stored column by the constant's name would miss it.
    ''' </summary>
    Public Const TableProductVersionControl_Version As String = "LatestVersion"

    'Windows Update Tables
    Public Const TableWindowsUpdateETLFiles As String = "WindowsUpdateETLFiles"
    ''' <summary>
    ''' "ComputerId" here matches the computers group's string, lower-case d included, not the
    ''' "ComputerID" form used by the inventory groups.
    ''' </summary>
    Public Const TableWindowsUpdateETLFiles_ComputerId As String = "ComputerId"
    Public Const TableWindowsUpdateETLFiles_FileName As String = "FileName"
    Public Const TableWindowsUpdateETLFiles_File As String = "File"

    Public Const NotificationSeverityLow As Integer = 10

    ' Not Sure were I should move this guy.. this looks like ours.
    Public Const NullDBRecordValue As String = "--"

    ''' <summary>
    ''' Each x64 name is its base name plus " x64", and some names are prefixes of others. "Windows
    ''' 8" begins both "Windows 8.1" and "Windows 8 x64", so a StartsWith or Contains test on
    ''' "Windows 8" matches three entries. Only an exact equality test separates them.
    ''' </summary>
    Public Const LT_OS_HYPERV_SERVER_2012 As String = "Windows Hyper-V Server 2012 x64"
    Public Const LT_OS_HYPERV_SERVER_2012_R2 As String = "Windows Hyper-V Server 2012 R2 x64"
    Public Const LT_OS_SERVER_2012_R2 As String = "Windows Server 2012 R2 x64"
    Public Const LT_OS_SERVER_2012 As String = "Windows Server 2012 x64"
    Public Const LT_OS_WINDOWS_8_1 As String = "Windows 8.1"
    Public Const LT_OS_WINDOWS_8_1_64BIT As String = "Windows 8.1 x64"
    Public Const LT_OS_WINDOWS_8 As String = "Windows 8"
    Public Const LT_OS_WINDOWS_8_64BIT As String = "Windows 8 x64"
    Public Const LT_OS_WINDOWS_7 As String = "Windows 7"
    Public Const LT_OS_WINDOWS_7_64BIT As String = "Windows 7 x64"
    Public Const LT_OS_HYPERV_SERVER_2008 As String = "Windows Hyper-V Server 2008"
    Public Const LT_OS_HYPERV_SERVER_2008_R2 As String = "Windows Hyper-V Server 2008 R2"
    Public Const LT_OS_HYPERV_SERVER_2008_64BIT As String = "Windows Hyper-V Server 2008 x64"
    Public Const LT_OS_HYPERV_SERVER_2008_R2_64BIT As String = "Windows Hyper-V Server 2008 R2 x64"
    Public Const LT_OS_SERVER_2008 As String = "Windows Server 2008"
    Public Const LT_OS_SERVER_2008_R2 As String = "Windows Server 2008 R2"
    Public Const LT_OS_SERVER_2008_64BIT As String = "Windows Server 2008 x64"
    Public Const LT_OS_SERVER_2008_R2_64BIT As String = "Windows Server 2008 R2 x64"
    Public Const LT_OS_SERVER_2003 As String = "Windows Server 2003"
    Public Const LT_OS_SERVER_2003_64BIT As String = "Windows Server 2003 x64"
    Public Const LT_OS_VISTA As String = "Windows Vista"
    Public Const LT_OS_VISTA_64BIT As String = "Windows Vista x64"
    Public Const LT_OS_XP As String = "Windows XP"
    Public Const LT_OS_XP_64BIT As String = "Windows XP x64"
    Public Const LT_OS_NT As String = "Windows NT"
    ''' <summary>
    ''' This field starts as Nothing and is set the first time GetOperatingSystems runs. No code in
    ''' this class sets it back, so after the first call it always refers to the same list.
    ''' </summary>
    Private Shared _operatingSystemList As List(Of String)
    ''' <summary>
    ''' A private, ReadOnly object used only for locking. No outside code can lock on it, and it can
    ''' never be swapped for another instance, which would let two threads hold different locks at
    ''' once.
    ''' </summary>
    Private Shared ReadOnly _operatingSystemListLock As New Object()

    ''' <summary>
    ''' Builds the list once, then returns the same List instance on every call: 25 names in the
    ''' order they are added. Because callers share one instance, any Add or Remove by one caller is
    ''' seen by all later callers. The lock covers only the first build, not reads or writes made
    ''' later through the returned list.
    ''' </summary>
    Public Shared Function GetOperatingSystems() As List(Of String)
        SyncLock _operatingSystemListLock
            ' The test sits inside the lock. A second thread waiting at SyncLock will find the
            ' field already set when it enters, so it skips the build instead of creating a second
            ' list.
            If _operatingSystemList Is Nothing Then
                ' The field is assigned before any names are added. Without the lock, another
                ' caller could receive the list while it was only partly filled, for example
                ' holding 3 of the 25 entries.
                _operatingSystemList = New List(Of String)()
                ' The add order becomes list order. LT_OS_HYPERV_SERVER_2012 sits at index 0 and
                ' LT_OS_NT at index 24, so code that relies on positions depends on this sequence.
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2012)
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2012_R2)
                _operatingSystemList.Add(LT_OS_SERVER_2012_R2)
                _operatingSystemList.Add(LT_OS_SERVER_2012)
                _operatingSystemList.Add(LT_OS_WINDOWS_8_1)
                _operatingSystemList.Add(LT_OS_WINDOWS_8_1_64BIT)
                _operatingSystemList.Add(LT_OS_WINDOWS_8)
                _operatingSystemList.Add(LT_OS_WINDOWS_8_64BIT)
                _operatingSystemList.Add(LT_OS_WINDOWS_7)
                _operatingSystemList.Add(LT_OS_WINDOWS_7_64BIT)
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2008)
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2008_R2)
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2008_64BIT)
                _operatingSystemList.Add(LT_OS_HYPERV_SERVER_2008_R2_64BIT)
                _operatingSystemList.Add(LT_OS_SERVER_2008)
                _operatingSystemList.Add(LT_OS_SERVER_2008_R2)
                _operatingSystemList.Add(LT_OS_SERVER_2008_64BIT)
                _operatingSystemList.Add(LT_OS_SERVER_2008_R2_64BIT)
                _operatingSystemList.Add(LT_OS_SERVER_2003)
                _operatingSystemList.Add(LT_OS_SERVER_2003_64BIT)
                _operatingSystemList.Add(LT_OS_VISTA)
                _operatingSystemList.Add(LT_OS_VISTA_64BIT)
                _operatingSystemList.Add(LT_OS_XP)
                _operatingSystemList.Add(LT_OS_XP_64BIT)
                _operatingSystemList.Add(LT_OS_NT)
            End If
        End SyncLock
        ' The return happens after the lock is released, but by then the field has been set and
        ' filled by whichever thread built it. From the first call on, the value returned is never
        ' Nothing.
        Return _operatingSystemList
    End Function

    Public Const SOFTWARE_NAME_MAX_LENGTH As Integer = 150

    ' Added this for consistency.
    Public Shared ReadOnly MasterCulture As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")
    ''' <summary>
    ''' ChrW with a constant argument is allowed in a constant expression, which is why this
    ''' concatenation can still be a Const. The three ChrW(&amp;H200B) calls append zero-width
    ''' spaces, so the text displays like the visible address but is three characters longer and
    ''' does not compare equal to it.
    ''' </summary>
    Public Const RESULT_DATA_TYPE_HELP_URL As String = "http://docs.connectwise.com/ConnectWise_Automate/ConnectWise_Automate_Documentation/070/160/040/020?psa=1" & ChrW(&H200B) & ChrW(&H200B) & ChrW(&H200B)
    ''' <summary>
    ''' The en-US rule matches the MasterCulture instance declared above: comma groups digits and
    ''' period marks decimals. Parsed under those rules, "123,456,789.22" and "123456789.22" both
    ''' give 123456789.22.
    ''' </summary>
    Public Const NUMERIC_TYPE_FORMAT_HELPER_TEXT As String = "Numeric: Use en-US formatting like 123,456,789.22 or 123456789.22"

    ''' <summary>
    ''' The vbCrLf joins put each accepted pattern on its own line when the text is shown.
    ''' Concatenating string constants with vbCrLf still yields a constant, so this remains a Const.
    ''' </summary>
    Public Const NUMERIC_TYPE_IN_DEPTH_HELPER_TEXT As String = "Numeric: Select the Numeric data type and input your result value using en-US formatting based on the following examples. Expressions cannot be used with this type, commas are used for grouping, periods are used for decimal and negative indicators must go before the number. Examples of Accepted formats are: " & vbCrLf & "#,###,###,###.#######" & vbCrLf & "############.######" & vbCrLf & "############" & vbCrLf & "#,####" & vbCrLf & ".##"

    ''' <summary>
    ''' Month comes before day, and hours run from 0 to 23, so hour 13 means one in the afternoon.
    ''' The longer text below lists the accepted patterns exactly.
    ''' </summary>
    Public Const DATE_TYPE_FORMAT_HELPER_TEXT As String = "Date/Time: Use 24 hour formatting like MM/DD/YY HH:MM:SS"

    ''' <summary>
    ''' In .NET format strings, MM is the month, mm is minutes and HH is the hour on a 24-hour
    ''' clock. The listed patterns therefore read month/day/year, then hours:minutes:seconds. A
    ''' value with only a time matches the final HH:mm:ss pattern.
    ''' </summary>
    Public Const DATE_TYPE_IN_DEPTH_HELPER_TEXT As String = "Date/Time: Select Date/Time data type for comparing against a moment in time. The value must use a 24 Hour Clock and use this order for the values: Month/Day/Year and Hours:Minutes:Seconds. Format the values like this: MM/dd/yy, MM/dd/yyyy, MM/dd/yy HH:mm:ss, MM/dd/yyyy HH:mm:ss, or HH:mm:ss"

    Public Const VERSION_TYPE_FORMAT_HELPER_TEXT As String = "Version: Use for Software/Driver/Bios versions like 1.2.345.6 (#.#.#.#)"

    Public Const VERSION_TYPE_IN_DEPTH_HELPER_TEXT As String = "Version: Select the Version data type for Software, Driver, or Bios version numbers containing the major, minor, build, and revision numbers in a single string. The value must contain decimal delimiters for each version part with no trailing decimal, formatted like this example: #.#.#.#"

    ''' <summary>
    ''' Each data type has a short text ending in _FORMAT_HELPER_TEXT and a longer partner ending in
    ''' _IN_DEPTH_HELPER_TEXT, and each begins with the type name and a colon. A new data type
    ''' should get both texts, following the same pattern.
    ''' </summary>
    Public Const STRING_TYPE_FORMAT_HELPER_TEXT As String = "String: Use for All other result types, IP Addresses, certain conditions, and when using expressions."

    Public Const STRING_TYPE_IN_DEPTH_HELPER_TEXT As String = "String: Select the String data type for default remote monitor operation. String must be used for any text value, complex values in hex format, executable outputs containing multiple values, or any condition that uses Expressions for evaluation."
End Class
