-- The database the library reads and writes (MariaDB / MySQL), in its plainest working form:
-- the tables and columns the SQL of the repositories uses, and the routines it calls.
-- Load it into an empty database: mariadb -h127.0.0.1 -uroot <database> < src/Schema.sql
-- The server needs lower_case_table_names=1 (the code spells table names in mixed case).
-- Columns whose readers take the value as it comes (CInt, CStr, Convert.To*) are NOT NULL with a
-- default; text read through ToString may be NULL (a Nothing property is written as NULL).

-- == issue 3: core ==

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

-- == issue 4: computers ==

-- == issue 5: devices and tickets ==

-- == issue 6: search ==

-- == issue 8: scripts ==

-- == issue 11: permissions and configuration ==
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
