-- The database the library reads and writes (MariaDB / MySQL), in its plainest working form:
-- the tables and columns the SQL of the repositories uses, and the routines it calls.
-- Load it into an empty database: mariadb -h127.0.0.1 -uroot <database> < src/Schema.sql
-- The server needs lower_case_table_names=1 (the code spells table names in mixed case).
-- Columns whose readers take the value as it comes (CInt, CStr, Convert.To*) are NOT NULL with a
-- default; text read through ToString may be NULL (a Nothing property is written as NULL).

-- == core ==

CREATE TABLE Clients (
  ClientID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ExternalID INT NOT NULL DEFAULT 0,
  GUID VARCHAR(36) DEFAULT '',
  Name VARCHAR(255) DEFAULT '',
  FirstName VARCHAR(255) DEFAULT '',
  LastName VARCHAR(255) DEFAULT '',
  Company VARCHAR(255) DEFAULT '',
  Address1 VARCHAR(255) DEFAULT '',
  Address2 VARCHAR(255) DEFAULT '',
  City VARCHAR(255) DEFAULT '',
  State VARCHAR(255) DEFAULT '',
  Zip VARCHAR(50) DEFAULT '',
  Country VARCHAR(255) DEFAULT '',
  Phone VARCHAR(50) DEFAULT '',
  Fax VARCHAR(50) DEFAULT '',
  Comment TEXT,
  Permissions INT NOT NULL DEFAULT 0,
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Last_User VARCHAR(255) DEFAULT '',
  SupportMins INT NOT NULL DEFAULT 0,
  Flags INT NOT NULL DEFAULT 0,
  Score INT NOT NULL DEFAULT 0
);

CREATE TABLE locations (
  LocationID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientID INT NOT NULL DEFAULT 0,
  ContactID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  Address VARCHAR(255) DEFAULT '',
  Address2 VARCHAR(255) DEFAULT '',
  City VARCHAR(255) DEFAULT '',
  State VARCHAR(255) DEFAULT '',
  Zip VARCHAR(50) DEFAULT '',
  Phone VARCHAR(50) DEFAULT '',
  Fax VARCHAR(50) DEFAULT '',
  Comments TEXT,
  Country VARCHAR(255) DEFAULT '',
  KEY (ClientID)
);

CREATE TABLE contacts (
  ContactID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LocationID INT NOT NULL DEFAULT 0,
  ClientID INT NOT NULL DEFAULT 0,
  Firstname VARCHAR(255) NOT NULL DEFAULT '',
  LastName VARCHAR(255) NOT NULL DEFAULT '',
  Address1 VARCHAR(255) NOT NULL DEFAULT '',
  Address2 VARCHAR(255) NOT NULL DEFAULT '',
  City VARCHAR(255) NOT NULL DEFAULT '',
  State VARCHAR(255) NOT NULL DEFAULT '',
  Zip VARCHAR(50) NOT NULL DEFAULT '',
  Phone VARCHAR(50) NOT NULL DEFAULT '',
  Cell VARCHAR(50) NOT NULL DEFAULT '',
  Fax VARCHAR(50) NOT NULL DEFAULT '',
  Pager VARCHAR(50) NOT NULL DEFAULT '',
  Email VARCHAR(255) NOT NULL DEFAULT '',
  Emailpassword VARCHAR(255) NOT NULL DEFAULT '',
  MSN VARCHAR(255) NOT NULL DEFAULT '',
  AIM VARCHAR(255) NOT NULL DEFAULT '',
  ICQ VARCHAR(255) NOT NULL DEFAULT '',
  NetBiosName VARCHAR(255) NOT NULL DEFAULT '',
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Last_User VARCHAR(255) NOT NULL DEFAULT '',
  ExternalID INT NOT NULL DEFAULT 0,
  GUID VARCHAR(36) NOT NULL DEFAULT '',
  password VARCHAR(255) NOT NULL DEFAULT '',
  WebSecurity INT NOT NULL DEFAULT 0,
  PWSetFlag INT NOT NULL DEFAULT 0,
  ContactFlags INT NOT NULL DEFAULT 0,
  KEY (ClientID),
  KEY (LocationID)
);

CREATE TABLE Passwords (
  ClientId INT NOT NULL DEFAULT 0,
  LocationId INT NOT NULL DEFAULT 0,
  Title VARCHAR(255) DEFAULT '',
  UserName VARCHAR(255) DEFAULT '',
  Url VARCHAR(255) DEFAULT '',
  Notes TEXT,
  ExpireDate DATETIME NULL
);

CREATE TABLE ExtraField (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LTGuid VARCHAR(36) NOT NULL DEFAULT '',
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Section VARCHAR(255) NOT NULL DEFAULT '',
  Fill TEXT,
  FType INT NOT NULL DEFAULT 0,
  UnEditable INT NOT NULL DEFAULT 0,
  Form INT NOT NULL DEFAULT 0
);

CREATE TABLE ExtraFieldData (
  ID INT NOT NULL DEFAULT 0,
  ExtraFieldId INT NOT NULL DEFAULT 0,
  Value TEXT,
  PRIMARY KEY (ID, ExtraFieldId)
);

CREATE TABLE Vendors (
  VendorId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  VendorName VARCHAR(255) DEFAULT '',
  VendorUrl VARCHAR(255) DEFAULT '',
  VendorWeight INT NULL,
  VendorGuid VARCHAR(36) DEFAULT ''
);

CREATE TABLE VendorProducts (
  ProductId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  VendorId INT NOT NULL DEFAULT 0,
  LastUpdate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ProductName VARCHAR(255) DEFAULT '',
  ProductDescription TEXT,
  Price DOUBLE NOT NULL DEFAULT 0,
  ProductSku VARCHAR(255) DEFAULT '',
  ProductType INT NOT NULL DEFAULT 0
);

CREATE TABLE Possibilities (
  PossibilityId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TargetType INT NOT NULL DEFAULT 0,
  TargetId INT NOT NULL DEFAULT 0,
  LastUpdate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ProductId INT NOT NULL DEFAULT 0,
  Importance INT NOT NULL DEFAULT 0,
  Quantity INT NOT NULL DEFAULT 0,
  PossibilityName VARCHAR(255) DEFAULT '',
  PossibilityText TEXT,
  LastQuoteId INT NOT NULL DEFAULT 0,
  LastQuoteDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastQuotePrice DOUBLE NOT NULL DEFAULT 0,
  LastQuoteQuantity INT NOT NULL DEFAULT 0
);

CREATE TABLE Opportunities (
  OpportunityId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  OpportunityData MEDIUMTEXT,
  OpportunityStatus INT NOT NULL DEFAULT 0,
  ExternalId INT NOT NULL DEFAULT 0
);

CREATE TABLE PluginCalls (
  PluginType INT NOT NULL DEFAULT 0,
  ID INT NOT NULL DEFAULT 0,
  Param1 INT NOT NULL DEFAULT 0,
  Param2 INT NOT NULL DEFAULT 0,
  Param3 VARCHAR(255) NOT NULL DEFAULT '',
  Param4 VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE mastergroups (
  GroupID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ParentID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  FullName VARCHAR(1000) DEFAULT '',
  Master INT NOT NULL DEFAULT 0,
  GroupType INT NOT NULL DEFAULT 0,
  Template INT NOT NULL DEFAULT 0,
  Priority INT NOT NULL DEFAULT 0,
  AutoJoinScript INT NOT NULL DEFAULT 0
);

-- ClientID holds the user's classes, Permissions the preferred clients and Secondary the groups,
-- each as comma-ended id lists ("3,7,12,").
CREATE TABLE users (
  UserID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientID VARCHAR(1000) DEFAULT '',
  Name VARCHAR(255) DEFAULT '',
  Email VARCHAR(255) DEFAULT '',
  Permissions VARCHAR(1000) DEFAULT '',
  Flags INT NOT NULL DEFAULT 0,
  TicketLevel INT NOT NULL DEFAULT 0,
  OpenTickets INT NOT NULL DEFAULT 0,
  NewTickets INT NOT NULL DEFAULT 0,
  Secondary VARCHAR(1000) DEFAULT '',
  MapiProfile VARCHAR(255) DEFAULT '',
  CommandLevel INT NOT NULL DEFAULT 0,
  Manager INT NOT NULL DEFAULT 0,
  LoginReport INT NOT NULL DEFAULT 0,
  LogoutReport INT NOT NULL DEFAULT 0,
  AuditLevel INT NOT NULL DEFAULT 0,
  TicketRouter INT NOT NULL DEFAULT 0,
  Last_date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Last_User VARCHAR(255) DEFAULT '',
  RegionID INT NOT NULL DEFAULT 0,
  GroupSecurity INT NOT NULL DEFAULT 0,
  LimitAddress VARCHAR(255) DEFAULT ''
);

CREATE TABLE UserClasses (
  ClassID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) DEFAULT '',
  Permissions BIGINT UNSIGNED NOT NULL DEFAULT 0,
  PermissionsHigh BIGINT UNSIGNED NOT NULL DEFAULT 0
);

-- A permission set (PermID, the number in Clients.Permissions) holds one row per user class.
CREATE TABLE Permissions (
  PermID INT NOT NULL,
  ClassID INT NOT NULL,
  Permission BIGINT NOT NULL DEFAULT 0,
  PRIMARY KEY (PermID, ClassID)
);

CREATE TABLE Properties (
  Name VARCHAR(255) NOT NULL PRIMARY KEY,
  Value TEXT
);

CREATE TABLE AlertTemplate (
  AlertActionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Comment TEXT NOT NULL DEFAULT '',
  Guid VARCHAR(36) NOT NULL DEFAULT (UUID())
);

-- == computers ==

-- Flags, TotalMemory, ClientId, LocationId and ContactId are read with CLng or as they come, so a
-- computer is written with them set. DNSInfo holds 'host:suffix:server1;server2'; VirusDefs
-- 'yyyyMMdd'; Uptime minutes (negative: -1 shut down, -2 standby, -3 updating).
CREATE TABLE Computers (
  ComputerID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) DEFAULT '',
  Flags INT NOT NULL DEFAULT 0,
  FeatureFlags INT NOT NULL DEFAULT 0,
  TotalMemory INT NOT NULL DEFAULT 0,
  ClientID INT NOT NULL DEFAULT 0,
  LocationID INT NOT NULL DEFAULT 0,
  ContactID INT NOT NULL DEFAULT 0,
  BiosName VARCHAR(255) DEFAULT '',
  BiosFlash VARCHAR(255) DEFAULT '',
  BiosVer VARCHAR(255) DEFAULT '',
  BiosMFG VARCHAR(255) DEFAULT '',
  AssetDate DATETIME NULL,
  AssetTag VARCHAR(255) DEFAULT '',
  MAC VARCHAR(50) DEFAULT '',
  LastUsername VARCHAR(255) DEFAULT '',
  UserName VARCHAR(255) DEFAULT '',
  LocalAddress VARCHAR(50) DEFAULT '',
  RouterAddress VARCHAR(50) DEFAULT '',
  OS VARCHAR(255) DEFAULT '',
  Version VARCHAR(255) DEFAULT '',
  Processors VARCHAR(255) DEFAULT '',
  Comment TEXT,
  WarrantyEnd DATETIME NULL,
  VirusScanner INT NOT NULL DEFAULT 0,
  VirusDefs VARCHAR(20) DEFAULT '',
  VirusAP INT NOT NULL DEFAULT 0,
  LastContact DATETIME NULL,
  LastInventory DATETIME NULL,
  DateAdded DATETIME NULL DEFAULT CURRENT_TIMESTAMP,
  ServiceVersion VARCHAR(50) DEFAULT '',
  Domain VARCHAR(255) DEFAULT '',
  DNSInfo VARCHAR(1000) DEFAULT '',
  WinDir VARCHAR(255) DEFAULT '',
  Uptime INT NOT NULL DEFAULT 0,
  ScoreCPU DECIMAL(5,2) NULL,
  ScoreD3D DECIMAL(5,2) NULL,
  ScoreDisk DECIMAL(5,2) NULL,
  ScoreGraphics DECIMAL(5,2) NULL,
  ScoreMemory DECIMAL(5,2) NULL,
  KEY (ClientID),
  KEY (LocationID)
);

CREATE TABLE VirusScanners (
  VSCanID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) DEFAULT ''
);

-- BiosDate is text as '%m/%d/%Y'.
CREATE TABLE Inv_Bios (
  ComputerID INT NOT NULL PRIMARY KEY,
  BiosDate VARCHAR(20) DEFAULT '',
  SMBiosVersion VARCHAR(50) DEFAULT '',
  UEFISupport TINYINT(1) NOT NULL DEFAULT 0,
  Portable TINYINT(1) NOT NULL DEFAULT 0,
  VirtualMachine TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE Inv_OperatingSystem (
  ComputerID INT NOT NULL PRIMARY KEY,
  SystemDrive VARCHAR(10) DEFAULT '',
  MajorVersion INT NOT NULL DEFAULT 0,
  MinorVersion INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  ServicePack VARCHAR(255) DEFAULT '',
  Version VARCHAR(50) DEFAULT '',
  NET_Version VARCHAR(255) DEFAULT ''
);

-- Sizes in MB.
CREATE TABLE Drives (
  DriveID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ComputerID INT NOT NULL DEFAULT 0,
  Letter VARCHAR(10) DEFAULT '',
  Size INT NOT NULL DEFAULT 0,
  Free INT NOT NULL DEFAULT 0,
  FileSystem VARCHAR(50) DEFAULT '',
  Model VARCHAR(255) DEFAULT '',
  SmartStatus VARCHAR(255) DEFAULT '',
  Missing TINYINT(1) NOT NULL DEFAULT 0,
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  VolumeName VARCHAR(255) DEFAULT '',
  BackupFlag INT NOT NULL DEFAULT 0,
  SSD TINYINT(1) NOT NULL DEFAULT 0,
  Internal TINYINT(1) NOT NULL DEFAULT 1,
  KEY (ComputerID)
);

CREATE TABLE Inv_Chassis (
  ComputerID INT NOT NULL DEFAULT 0,
  Manufacturer VARCHAR(255) DEFAULT '',
  ProductName VARCHAR(255) DEFAULT '',
  Version VARCHAR(255) DEFAULT '',
  SerialNumber VARCHAR(255) DEFAULT '',
  UUID VARCHAR(64) DEFAULT '',
  SKUNumber VARCHAR(255) DEFAULT '',
  Family VARCHAR(255) DEFAULT '',
  ChassisType VARCHAR(255) DEFAULT '',
  ChassisLock INT NOT NULL DEFAULT 0,
  AssetTag VARCHAR(255) DEFAULT '',
  HeightUnits INT NOT NULL DEFAULT 0,
  SystemBootState INT NOT NULL DEFAULT 0,
  PowerSupplyBootState INT NOT NULL DEFAULT 0,
  ThermalBootState INT NOT NULL DEFAULT 0,
  MBProduct VARCHAR(255) DEFAULT '',
  MBSerialNumber VARCHAR(255) DEFAULT '',
  MBVersion VARCHAR(255) DEFAULT '',
  MBManufacturer VARCHAR(255) DEFAULT '',
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

-- Size in MB, Speed in MHz; FormFactor and MemoryType are CIM codes (cim_memorytype).
CREATE TABLE Inv_MemorySlots (
  SlotHandle INT NOT NULL DEFAULT 0,
  ComputerID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  Bank VARCHAR(255) DEFAULT '',
  FormFactor INT NOT NULL DEFAULT 0,
  TotalWidth INT NOT NULL DEFAULT 0,
  DataWidth INT NOT NULL DEFAULT 0,
  Size INT NOT NULL DEFAULT 0,
  MemoryType INT NOT NULL DEFAULT 0,
  Speed INT NOT NULL DEFAULT 0,
  Manufacturer VARCHAR(255) DEFAULT '',
  SerialNumber VARCHAR(255) DEFAULT '',
  PartNumber VARCHAR(255) DEFAULT '',
  AssetTag VARCHAR(255) DEFAULT '',
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

-- Speed in MHz; Family is a cim_processorfamily ID.
CREATE TABLE Inv_Processor (
  ProcessorHandle INT NOT NULL DEFAULT 0,
  ComputerID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  Socket VARCHAR(255) DEFAULT '',
  Enabled TINYINT(1) NOT NULL DEFAULT 0,
  Family VARCHAR(50) DEFAULT '',
  Manufacturer VARCHAR(255) DEFAULT '',
  Speed INT NOT NULL DEFAULT 0,
  L1Cache INT NOT NULL DEFAULT 0,
  L2Cache INT NOT NULL DEFAULT 0,
  L3Cache INT NOT NULL DEFAULT 0,
  SerialNumber VARCHAR(255) DEFAULT '',
  PartNumber VARCHAR(255) DEFAULT '',
  Cores INT NOT NULL DEFAULT 0,
  Threads INT NOT NULL DEFAULT 0,
  `64bit` TINYINT(1) NOT NULL DEFAULT 0,
  Dep TINYINT(1) NOT NULL DEFAULT 0,
  Virutalization TINYINT(1) NOT NULL DEFAULT 0,
  PowerControl TINYINT(1) NOT NULL DEFAULT 0,
  HardwareThread TINYINT(1) NOT NULL DEFAULT 0,
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

-- Modules is a ':'-separated list; MemSize in bytes.
CREATE TABLE Processes (
  ComputerID INT NOT NULL DEFAULT 0,
  ProcID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  ProcPath VARCHAR(1000) DEFAULT '',
  Args TEXT,
  CPUTime INT NOT NULL DEFAULT 0,
  MemSize BIGINT NOT NULL DEFAULT 0,
  Modules TEXT,
  Priority INT NOT NULL DEFAULT 0,
  KEY (ComputerID)
);

-- Size in bytes.
CREATE TABLE Software (
  ComputerID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  Version VARCHAR(255) DEFAULT '',
  DateInstalled DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Location VARCHAR(1000) DEFAULT '',
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Size BIGINT NOT NULL DEFAULT 0,
  Uninstall TEXT,
  KEY (ComputerID)
);

CREATE TABLE Services (
  ComputerID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) DEFAULT '',
  Display VARCHAR(255) DEFAULT '',
  Driver INT NOT NULL DEFAULT 0,
  PathName VARCHAR(1000) DEFAULT '',
  RunLevels VARCHAR(255) DEFAULT '',
  Startup VARCHAR(50) DEFAULT '',
  State VARCHAR(50) DEFAULT '',
  ServiceType VARCHAR(50) DEFAULT '',
  Username VARCHAR(255) DEFAULT '',
  KEY (ComputerID)
);

CREATE TABLE Inv_Devices (
  ComputerID INT NOT NULL DEFAULT 0,
  PNPDeviceID VARCHAR(255) DEFAULT '',
  Name VARCHAR(255) DEFAULT '',
  DeviceType VARCHAR(255) DEFAULT '',
  DriverVersion VARCHAR(255) DEFAULT '',
  DriverDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  DriverName VARCHAR(255) DEFAULT '',
  DriverFile VARCHAR(1000) DEFAULT '',
  Manufacturer VARCHAR(255) DEFAULT '',
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

CREATE TABLE Inv_NetworkCard (
  ComputerID INT NOT NULL DEFAULT 0,
  PNPDeviceID VARCHAR(255) DEFAULT '',
  Description VARCHAR(255) DEFAULT '',
  AdapterType VARCHAR(255) DEFAULT '',
  Mac VARCHAR(50) DEFAULT '',
  IPAddress VARCHAR(255) DEFAULT '',
  NetMask VARCHAR(255) DEFAULT '',
  Gateway VARCHAR(255) DEFAULT '',
  DHCPEnabled TINYINT(1) NOT NULL DEFAULT 0,
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

-- Memory in MB, as text the summaries add up with CLng.
CREATE TABLE Inv_VideoCard (
  ComputerID INT NOT NULL DEFAULT 0,
  PNPDeviceID VARCHAR(255) DEFAULT '',
  VideoProcessor VARCHAR(255) DEFAULT '',
  Mode VARCHAR(255) DEFAULT '',
  Memory VARCHAR(50) NOT NULL DEFAULT '0',
  Architecture VARCHAR(255) DEFAULT '',
  MemoryType VARCHAR(255) DEFAULT '',
  AdapterDAC VARCHAR(255) DEFAULT '',
  BitsPerPixel INT NOT NULL DEFAULT 0,
  DateUpdated DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

-- Type 1 assigned by hand, 2 excluded; other rows count while CurrentlyDetected = 1.
CREATE TABLE RoleDefinitions (
  RoleDefinitionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  RoleName VARCHAR(255) DEFAULT '',
  RoleType VARCHAR(255) DEFAULT '',
  RoleSubType VARCHAR(255) DEFAULT '',
  RoleDetectionGuid VARCHAR(36) DEFAULT ''
);

CREATE TABLE ComputerRoleDefinitions (
  ComputerID INT NOT NULL DEFAULT 0,
  RoleDefinitionID INT NOT NULL DEFAULT 0,
  SerialKey VARCHAR(255) DEFAULT '',
  ProductKey VARCHAR(255) DEFAULT '',
  Type INT NOT NULL DEFAULT 0,
  CurrentlyDetected TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (ComputerID, RoleDefinitionID)
);

CREATE TABLE ComputerConfig (
  ComputerID INT NOT NULL PRIMARY KEY,
  BalloonTipTitleText VARCHAR(255) DEFAULT '',
  TrayText VARCHAR(255) DEFAULT '',
  CacheDir VARCHAR(255) DEFAULT '',
  CacheUsername VARCHAR(255) DEFAULT '',
  HeartbeatFrequency INT NOT NULL DEFAULT 0,
  HeartbeatPort INT NOT NULL DEFAULT 0,
  HeartbeatServer VARCHAR(255) DEFAULT '',
  HeartbeatEnable TINYINT(1) NOT NULL DEFAULT 0,
  EnableRSS TINYINT(1) NOT NULL DEFAULT 0,
  ProxyServer VARCHAR(255) DEFAULT '',
  ProxyUsername VARCHAR(255) DEFAULT '',
  RSSFeedAddress1 VARCHAR(255) DEFAULT '',
  RSSFeedAddress2 VARCHAR(255) DEFAULT '',
  RSSFeedAddress3 VARCHAR(255) DEFAULT '',
  RSSFeedAddress4 VARCHAR(255) DEFAULT '',
  ServerAddress VARCHAR(255) DEFAULT '',
  TechConnectedTitle VARCHAR(255) DEFAULT '',
  TempDir VARCHAR(255) DEFAULT '',
  TicketFromName VARCHAR(255) DEFAULT '',
  TicketSubjectName VARCHAR(255) DEFAULT ''
);

CREATE TABLE ProbeConfig (
  ProbeID INT NOT NULL PRIMARY KEY,
  EvvaLinPush INT NOT NULL DEFAULT 0
);

CREATE TABLE cim_memorytype (
  MemoryType INT NOT NULL PRIMARY KEY,
  Description VARCHAR(255) DEFAULT ''
);

CREATE TABLE cim_processorfamily (
  ID INT NOT NULL PRIMARY KEY,
  Value VARCHAR(255) DEFAULT ''
);

-- == devices and tickets ==

-- Mobile devices: one row per device, details in mobiledeviceinfo (may be missing).
CREATE TABLE mobiledevices (
  MobileID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientID INT NOT NULL DEFAULT 0,
  LocationID INT NOT NULL DEFAULT 0,
  ContactID INT NOT NULL DEFAULT 0,
  OsType INT NOT NULL DEFAULT 0,
  DeviceType INT NOT NULL DEFAULT 0,
  PropertyStatus INT NOT NULL DEFAULT 0,
  UDID VARCHAR(100) NOT NULL DEFAULT ''
);
CREATE TABLE mobiledeviceinfo (
  MobileID INT NOT NULL PRIMARY KEY,
  DeviceName VARCHAR(255) NOT NULL DEFAULT '',
  ModelName VARCHAR(255) NOT NULL DEFAULT '',
  Model VARCHAR(255) NOT NULL DEFAULT '',
  OsVersion VARCHAR(50) NOT NULL DEFAULT '',
  MAC VARCHAR(50) NOT NULL DEFAULT '',
  IPAddr VARCHAR(50) NOT NULL DEFAULT '',
  CpuTotal INT NOT NULL DEFAULT 0,
  CpuType VARCHAR(100) NOT NULL DEFAULT '',
  DiskTotal INT NOT NULL DEFAULT 0,
  TotalMemory INT NOT NULL DEFAULT 0,
  Manufacturer VARCHAR(255) NOT NULL DEFAULT '',
  PhoneNumber VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE MobileAndroidInstalledApps (
  MobileId INT NOT NULL,
  AppId INT NOT NULL,
  Entered DATETIME NULL,
  PRIMARY KEY (MobileId, AppId)
);
CREATE TABLE MobileAndroidAppLookup (
  AppId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AppName VARCHAR(255) NOT NULL DEFAULT '',
  AppVersion VARCHAR(50) NOT NULL DEFAULT ''
);
CREATE TABLE MobileIosInstalledApps (
  MobileId INT NOT NULL,
  AppId INT NOT NULL,
  Entered DATETIME NULL,
  PRIMARY KEY (MobileId, AppId)
);
CREATE TABLE MobileIosAppLookup (
  AppId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  AppName VARCHAR(255) NOT NULL DEFAULT '',
  AppVersion VARCHAR(50) NOT NULL DEFAULT ''
);

-- Network devices (DeviceType INT: read as a boxed Int32), SNMP data and the device library.
CREATE TABLE NetworkDevices (
  DeviceId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  LocationId INT NOT NULL DEFAULT 0,
  AssetDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  MAC VARCHAR(50) NOT NULL DEFAULT '',
  LastContact DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  LastInventory DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  IPAddress VARCHAR(50) NOT NULL DEFAULT '',
  OS VARCHAR(255) NOT NULL DEFAULT '',
  DeviceType INT NOT NULL DEFAULT 0,
  ManufacturerName VARCHAR(255) NOT NULL DEFAULT '',
  Sync INT NOT NULL DEFAULT 0,
  ModelName VARCHAR(255) NOT NULL DEFAULT '',
  OpenPorts TEXT NOT NULL DEFAULT '',
  SnmpCOMM VARCHAR(100) NOT NULL DEFAULT '',
  CommunitySet VARCHAR(100) NOT NULL DEFAULT '',
  SnmpVersions INT NOT NULL DEFAULT 0,
  SnmpV3AuthMethod INT NOT NULL DEFAULT 0,
  SnmpV3AuthPassword VARCHAR(100) NOT NULL DEFAULT '',
  SnmpV3EncryptMethod INT NOT NULL DEFAULT 0,
  SnmpV3EncryptPassword VARCHAR(100) NOT NULL DEFAULT '',
  SnmpV3User VARCHAR(100) NOT NULL DEFAULT '',
  SNMPTree VARCHAR(255) NOT NULL DEFAULT ''
);
CREATE TABLE LookupDeviceCode (
  DeviceCode INT NOT NULL PRIMARY KEY,
  DeviceType VARCHAR(50) NOT NULL DEFAULT ''
);
-- Labels of the device type codes (ManagedConstants.vb).
INSERT INTO LookupDeviceCode (DeviceCode, DeviceType) VALUES
  (0,'Generic'),(1,'Terminal'),(2,'Printer'),(3,'Computer'),(4,'NAS/Disk'),(5,'VOIP'),(6,'Camera/Scanner'),
  (7,'Router'),(8,'Firewall'),(9,'Bridge'),(10,'Switch'),(11,'WiFi Access Point'),(12,'Multimedia Device'),
  (13,'HomeAutomation'),(14,'PLC'),(15,'UPS/Battery Backup'),(16,'HewlettPackard ILO'),(17,'Dell Remote Access ILO'),
  (18,'VMWare Management Interface');
CREATE TABLE ProbeInternal_SystemInfo (
  DeviceId INT NOT NULL PRIMARY KEY,
  SysContact VARCHAR(255) NOT NULL DEFAULT '',
  SysDescr TEXT NOT NULL DEFAULT '',
  SysLocation VARCHAR(255) NOT NULL DEFAULT '',
  SysName VARCHAR(255) NOT NULL DEFAULT '',
  SysObjectId VARCHAR(255) NOT NULL DEFAULT '',
  SysServices INT NOT NULL DEFAULT 0,
  SysUptime BIGINT NOT NULL DEFAULT 0
);
CREATE TABLE DeviceLibrary (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GUID VARCHAR(36) NOT NULL DEFAULT '',
  DeviceName VARCHAR(255) NOT NULL DEFAULT ''
);
-- Retired computers (the readers check for NULL, Create writes NULL for unset text).
CREATE TABLE RetiredAssets (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientID INT NOT NULL DEFAULT 0,
  LocationID INT NOT NULL DEFAULT 0,
  ComputerID INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) NULL,
  OS VARCHAR(255) NULL,
  WinDir VARCHAR(255) NULL,
  Version VARCHAR(255) NULL,
  BiosName VARCHAR(255) NULL,
  BiosVer VARCHAR(255) NULL,
  BiosMFG VARCHAR(255) NULL,
  BiosFlash VARCHAR(255) NULL,
  USB TEXT NULL,
  Tape TEXT NULL,
  Sound TEXT NULL,
  SCSI TEXT NULL,
  Serial TEXT NULL,
  Parallel TEXT NULL,
  Comment TEXT NULL,
  Memory TEXT NULL,
  Video TEXT NULL,
  Processors TEXT NULL,
  Nic TEXT NULL,
  DNSInfo TEXT NULL,
  LocalAddress VARCHAR(50) NULL,
  RouterAddress VARCHAR(50) NULL,
  Modems TEXT NULL,
  AssetTag VARCHAR(255) NULL,
  Assetdate DATETIME NULL,
  RetiredDate DATETIME NULL,
  RetireComments TEXT NULL,
  Password VARCHAR(255) NULL,
  KEY (ComputerID)
);

-- Tickets and their entries; the readers convert every column without NULL checks.
CREATE TABLE Tickets (
  TicketId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ClientId INT NOT NULL DEFAULT 0,
  ProjectId INT NOT NULL DEFAULT 0,
  ComputerId INT NOT NULL DEFAULT 0,
  Status INT NOT NULL DEFAULT 0,
  Subject VARCHAR(255) NOT NULL DEFAULT '',
  `Time` INT NOT NULL DEFAULT 0,
  Priority INT NOT NULL DEFAULT 0,
  UserID INT NOT NULL DEFAULT 0,
  DueDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  StartedDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  ContactDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  UpdateDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  RequestorEmail VARCHAR(255) NOT NULL DEFAULT '',
  CCEmail VARCHAR(255) NOT NULL DEFAULT '',
  `Level` INT NOT NULL DEFAULT 0,
  Category INT NOT NULL DEFAULT 0,
  LocationId INT NOT NULL DEFAULT 0,
  ExternalId INT NOT NULL DEFAULT 0,
  MonitorId INT NOT NULL DEFAULT 0,
  GroupId INT NOT NULL DEFAULT 0,
  GUID VARCHAR(36) NOT NULL DEFAULT ''
);
CREATE TABLE TicketData (
  TicketDataId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TicketId INT NOT NULL DEFAULT 0,
  DataType INT NOT NULL DEFAULT 0,
  Data TEXT NOT NULL DEFAULT '',
  Attachment BLOB NOT NULL DEFAULT '',
  Address VARCHAR(255) NOT NULL DEFAULT '',
  UserId INT NOT NULL DEFAULT 0,
  TicketDataDate DATETIME NOT NULL DEFAULT '0000-00-00 00:00:00',
  KEY (TicketId)
);
CREATE TABLE TicketPriority (
  Priority INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(100) NOT NULL DEFAULT ''
);
CREATE TABLE TicketStatus (
  TicketStatusId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TicketStatus VARCHAR(100) NOT NULL DEFAULT ''
);
CREATE TABLE infocategory (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CategoryName VARCHAR(100) NOT NULL DEFAULT '',
  Description VARCHAR(255) NOT NULL DEFAULT ''
);

-- Internal monitors (agents) and remote monitors of groups (groupagents).
CREATE TABLE agents (
  AgentId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Name VARCHAR(255) NULL,
  LocId INT NOT NULL DEFAULT 0,
  ClientId INT NOT NULL DEFAULT 0,
  ComputerId INT NOT NULL DEFAULT 0,
  CheckAction INT NOT NULL DEFAULT 0,
  DataOut TEXT NULL,
  `Where` TEXT NULL,
  What TEXT NULL,
  AlertAction INT NOT NULL DEFAULT 0,
  AlertMessage TEXT NULL,
  FailCount INT NOT NULL DEFAULT 0
);
CREATE TABLE groupagents (
  AgentId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  GroupId INT NOT NULL DEFAULT 0,
  SearchId INT NOT NULL DEFAULT 0,
  Name VARCHAR(255) NULL,
  ContactId INT NOT NULL DEFAULT 0,
  CheckAction INT NOT NULL DEFAULT 0,
  AlertAction INT NOT NULL DEFAULT 0,
  AlertMessage TEXT NULL,
  `Interval` INT NOT NULL DEFAULT 0,
  `Where` TEXT NULL,
  What TEXT NULL,
  DataOut TEXT NULL,
  KEY (GroupId)
);

-- == search ==

-- == scripts ==
-- A script per row (PackedScript). LicenseData and ScriptData hold the gzipped, for a licensed
-- script also encrypted, XML as ASCII text, read back as bytes; the INSERT leaves ScriptId out
-- for a new script.
CREATE TABLE LT_Scripts (
  ScriptId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FolderId INT NOT NULL DEFAULT 0,
  ScriptName VARCHAR(255) NULL,
  ScriptNotes TEXT NULL,
  Permission TEXT NULL,
  EditPermission TEXT NULL,
  ComputerScript TINYINT(1) NOT NULL DEFAULT 0,
  LocationScript TINYINT(1) NOT NULL DEFAULT 0,
  MaintenanceScript TINYINT(1) NOT NULL DEFAULT 0,
  FunctionScript TINYINT(1) NOT NULL DEFAULT 0,
  LicenseData BLOB NOT NULL,
  ScriptData LONGBLOB NOT NULL,
  ScriptVersion INT NOT NULL DEFAULT 1,
  ScriptGuid VARCHAR(64) NULL,
  ScriptFlags INT NOT NULL DEFAULT 0,
  Parameters TEXT NULL
);

-- The script log rows ScriptUtilities.FormatScriptLogMessage writes (ScriptStatus 2), and the
-- inventory tables whose newest Last_Date its SqlIsCurrentInventory* queries read, as they read
-- Drives and Software.
CREATE TABLE h_Scripts (
  ScriptID INT NOT NULL DEFAULT 0,
  ComputerID INT NOT NULL DEFAULT 0,
  ClientID INT NOT NULL DEFAULT 0,
  StepID INT NOT NULL DEFAULT 0,
  ScriptStatus INT NOT NULL DEFAULT 0,
  Message TEXT,
  ScriptInstanceID INT NOT NULL DEFAULT 0
);

CREATE TABLE AutoStartup (
  ComputerID INT NOT NULL DEFAULT 0,
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);

CREATE TABLE EventLogs (
  ComputerID INT NOT NULL DEFAULT 0,
  Last_Date DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY (ComputerID)
);


-- == permissions and configuration ==
CREATE TABLE usersec (
  UserID INT NOT NULL,
  ClientID INT NOT NULL DEFAULT 0,
  ComputerID INT NOT NULL DEFAULT 0,
  Permission BIGINT NOT NULL DEFAULT 0,
  PRIMARY KEY (UserID, ClientID, ComputerID)
);

ALTER TABLE mastergroups ADD Parents TEXT NULL, ADD Children TEXT NULL;

CREATE TABLE userclasspluginpermissions (
  PluginGUID CHAR(36) NOT NULL,
  ClassID INT NOT NULL,
  Permissions BIGINT NOT NULL DEFAULT 0,
  UNIQUE KEY (PluginGUID, ClassID)
);

CREATE TABLE plugins (
  GUID CHAR(36) NOT NULL PRIMARY KEY,
  Name VARCHAR(255) NOT NULL DEFAULT '',
  Enable TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE advancedconfig (
  ConfigID INT NOT NULL PRIMARY KEY,
  HeartbeatDbUpdateInterval INT NOT NULL DEFAULT 30,
  HeartbeatForceFasTalk TINYINT(1) NOT NULL DEFAULT 0,
  HeartbeatForceScriptKeepAlive TINYINT(1) NOT NULL DEFAULT 0
);
INSERT INTO advancedconfig (ConfigID) VALUES (1);

CREATE TABLE config (
  ReplicationDb TEXT NULL
);
INSERT INTO config (ReplicationDb) VALUES (NULL);

CREATE TABLE vue_properties (
  name VARCHAR(100) NOT NULL PRIMARY KEY,
  value TEXT NULL
);

CREATE TABLE dbaseagentcontrol (
  id INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  command INT NOT NULL DEFAULT 0,
  parameters TEXT NULL
);

CREATE TABLE lt_servers (
  ServerID INT NOT NULL PRIMARY KEY,
  FriendlyName VARCHAR(255) NOT NULL DEFAULT ''
);

CREATE TABLE lt_web_servers_config (
  ConfigurationId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ServerID INT NOT NULL,
  LogAllRequestTimeTake TINYINT(1) NOT NULL DEFAULT 0,
  LogLoginErrors TINYINT(1) NOT NULL DEFAULT 0,
  EnableASPDebug TINYINT(1) NOT NULL DEFAULT 0,
  EnableMobileDebug TINYINT(1) NOT NULL DEFAULT 0,
  EnableVerboseDebug TINYINT(1) NOT NULL DEFAULT 0,
  LogAllSQL TINYINT(1) NOT NULL DEFAULT 0,
  EnableMaxLogSize TINYINT(1) NOT NULL DEFAULT 0,
  MaxLogSize INT NOT NULL DEFAULT 0,
  EnableMACSignUp TINYINT(1) NOT NULL DEFAULT 0,
  MACSignUpTimeLimit INT NOT NULL DEFAULT 0,
  MACSignUpBlackList TEXT NULL,
  LocationToIPMapping TINYINT(1) NOT NULL DEFAULT 0,
  ResignUpAgentsWithBadPassword TINYINT(1) NOT NULL DEFAULT 0,
  UninstallMissingAgents TINYINT(1) NOT NULL DEFAULT 0,
  AutoDeleteOnUninstall TINYINT(1) NOT NULL DEFAULT 0,
  AllowNativeLinuxAgents TINYINT(1) NOT NULL DEFAULT 0,
  ShowDefaultDeployment TINYINT(1) NOT NULL DEFAULT 0,
  EnableBlacklistEmptyMACSignup TINYINT(1) NOT NULL DEFAULT 0,
  UNIQUE KEY (ServerID)
);

-- The user's access groups (users.Secondary, a comma list), read by PermissionsManager.
DELIMITER //
CREATE PROCEDURE sp_UpdateUserSec(IN argUserID INT)
BEGIN
  SELECT Secondary FROM users WHERE UserID = argUserID;
END //
DELIMITER ;

-- == routines ==
-- Functions and procedures go here, each between DELIMITER // and DELIMITER ; (the mariadb
-- client reads them so); mark functions DETERMINISTIC.

-- n-th item (1-based) of a delimited list; '' when there is none.
DELIMITER //
CREATE FUNCTION stringSplit(s TEXT, delim VARCHAR(12), n INT) RETURNS TEXT DETERMINISTIC
  RETURN REPLACE(SUBSTRING(SUBSTRING_INDEX(s, delim, n), CHAR_LENGTH(SUBSTRING_INDEX(s, delim, n - 1)) + 1), delim, '') //
DELIMITER ;

-- LT_CompareVersions(a, b): <0, 0 or >0 as version a is below, equal to or above b; the dotted
-- parts are compared as numbers (a missing part counts as 0, so 1.2 = 1.2.0). NULL if either is NULL.
DELIMITER //
CREATE FUNCTION LT_CompareVersions(a VARCHAR(255), b VARCHAR(255)) RETURNS INT DETERMINISTIC
BEGIN
  DECLARE i INT DEFAULT 1;
  DECLARE partA, partB DECIMAL(65, 0);
  DECLARE parts INT;
  IF a IS NULL OR b IS NULL THEN
    RETURN NULL;
  END IF;
  SET parts = GREATEST(LENGTH(a) - LENGTH(REPLACE(a, '.', '')), LENGTH(b) - LENGTH(REPLACE(b, '.', ''))) + 1;
  WHILE i <= parts DO
    SET partA = IFNULL(NULLIF(REGEXP_SUBSTR(SUBSTRING_INDEX(SUBSTRING_INDEX(CONCAT(TRIM(a), REPEAT('.', parts)), '.', i), '.', -1), '^[0-9]+'), ''), '0');
    SET partB = IFNULL(NULLIF(REGEXP_SUBSTR(SUBSTRING_INDEX(SUBSTRING_INDEX(CONCAT(TRIM(b), REPEAT('.', parts)), '.', i), '.', -1), '^[0-9]+'), ''), '0');
    IF partA <> partB THEN
      RETURN IF(partA < partB, -1, 1);
    END IF;
    SET i = i + 1;
  END WHILE;
  RETURN 0;
END //
DELIMITER ;
