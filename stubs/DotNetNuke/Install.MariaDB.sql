-- Install script of the platform stand-in: the host's own tables (MariaDB) and RegisterModuleControl.
-- Runs first on a fresh database; every part's src/Install.MariaDB.sql follows, then Seed.MariaDB.sql.

CREATE TABLE Portals (
  PortalID INT AUTO_INCREMENT PRIMARY KEY,
  PortalName VARCHAR(128) NOT NULL,
  HomeDirectory VARCHAR(100) NOT NULL DEFAULT '',
  Email VARCHAR(100) NULL,
  Description VARCHAR(500) NULL,
  AdministratorId INT NULL,
  AdministratorRoleId INT NULL,
  RegisteredRoleId INT NULL,
  HomeTabId INT NULL,
  LoginTabId INT NULL,
  UserTabId INT NULL,
  UserRegistration INT NOT NULL DEFAULT 0,
  DefaultLanguage VARCHAR(10) NOT NULL DEFAULT 'en-US',
  GUID CHAR(36) NOT NULL
);

CREATE TABLE PortalAlias (
  PortalAliasID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NOT NULL,
  HTTPAlias VARCHAR(200) NOT NULL,
  IsPrimary TINYINT(1) NOT NULL DEFAULT 0,
  UNIQUE KEY IX_PortalAlias (HTTPAlias)
);

CREATE TABLE PortalSettings (
  PortalID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue TEXT NULL,
  PRIMARY KEY (PortalID, SettingName)
);

CREATE TABLE PortalGroups (
  PortalGroupID INT AUTO_INCREMENT PRIMARY KEY,
  MasterPortalID INT NOT NULL,
  PortalGroupName VARCHAR(100) NOT NULL,
  PortalGroupDescription TEXT NULL,
  AuthenticationDomain VARCHAR(200) NULL
);

CREATE TABLE HostSettings (
  SettingName VARCHAR(50) NOT NULL PRIMARY KEY,
  SettingValue TEXT NULL
);

CREATE TABLE Users (
  UserID INT AUTO_INCREMENT PRIMARY KEY,
  Username VARCHAR(100) NOT NULL,
  FirstName VARCHAR(50) NOT NULL DEFAULT '',
  LastName VARCHAR(50) NOT NULL DEFAULT '',
  DisplayName VARCHAR(128) NOT NULL DEFAULT '',
  Email VARCHAR(256) NOT NULL DEFAULT '',
  IsSuperUser TINYINT(1) NOT NULL DEFAULT 0,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  Password VARCHAR(128) NOT NULL,
  PasswordSalt VARCHAR(64) NOT NULL,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastLoginDate DATETIME NULL,
  UNIQUE KEY IX_Users (Username)
);

CREATE TABLE UserPortals (
  UserId INT NOT NULL,
  PortalId INT NOT NULL,
  Authorised TINYINT(1) NOT NULL DEFAULT 1,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  PRIMARY KEY (UserId, PortalId)
);

CREATE TABLE Profile (
  UserID INT NOT NULL,
  PropertyName VARCHAR(50) NOT NULL,
  PropertyValue TEXT NULL,
  PRIMARY KEY (UserID, PropertyName)
);

CREATE TABLE Roles (
  RoleID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NOT NULL,
  RoleName VARCHAR(50) NOT NULL,
  Description VARCHAR(1000) NULL,
  UNIQUE KEY IX_Roles (PortalID, RoleName)
);

CREATE TABLE UserRoles (
  UserRoleID INT AUTO_INCREMENT PRIMARY KEY,
  UserID INT NOT NULL,
  RoleID INT NOT NULL,
  EffectiveDate DATETIME NULL,
  ExpiryDate DATETIME NULL,
  KEY IX_UserRoles (UserID, RoleID)
);

CREATE TABLE Tabs (
  TabID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  TabOrder INT NOT NULL DEFAULT 0,
  TabName VARCHAR(200) NOT NULL,
  Title VARCHAR(200) NULL,
  Description VARCHAR(500) NULL,
  IsVisible TINYINT(1) NOT NULL DEFAULT 1,
  ParentId INT NULL,
  Level INT NOT NULL DEFAULT 0,
  TabPath VARCHAR(255) NOT NULL DEFAULT '',
  DisableLink TINYINT(1) NOT NULL DEFAULT 0,
  Url VARCHAR(255) NULL,
  SkinSrc VARCHAR(200) NULL,
  PageHeadText TEXT NULL,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  StartDate DATETIME NULL,
  EndDate DATETIME NULL,
  CultureCode VARCHAR(10) NULL,
  UniqueId CHAR(36) NULL
);

-- PermissionKey VIEW / EDIT; RoleID -1 = All Users, -3 = Unauthenticated Users.
CREATE TABLE TabPermission (
  TabPermissionID INT AUTO_INCREMENT PRIMARY KEY,
  TabID INT NOT NULL,
  PermissionKey VARCHAR(50) NOT NULL,
  RoleID INT NULL,
  UserID INT NULL,
  AllowAccess TINYINT(1) NOT NULL DEFAULT 1,
  KEY IX_TabPermission (TabID)
);

CREATE TABLE DesktopModules (
  DesktopModuleID INT AUTO_INCREMENT PRIMARY KEY,
  ModuleName VARCHAR(128) NOT NULL,
  FriendlyName VARCHAR(128) NOT NULL,
  FolderName VARCHAR(128) NOT NULL DEFAULT '',
  Description VARCHAR(2000) NULL,
  Version VARCHAR(8) NULL,
  BusinessControllerClass VARCHAR(200) NULL,
  UNIQUE KEY IX_DesktopModules (ModuleName)
);

CREATE TABLE ModuleDefinitions (
  ModuleDefID INT AUTO_INCREMENT PRIMARY KEY,
  DesktopModuleID INT NOT NULL,
  FriendlyName VARCHAR(128) NOT NULL,
  DefinitionName VARCHAR(128) NULL,
  DefaultCacheTime INT NOT NULL DEFAULT 0
);

-- ControlType is the SecurityAccessLevel: -1 anonymous, 0 view, 1 edit, 2 admin, 3 host.
CREATE TABLE ModuleControls (
  ModuleControlID INT AUTO_INCREMENT PRIMARY KEY,
  ModuleDefID INT NULL,
  ControlKey VARCHAR(50) NOT NULL DEFAULT '',
  ControlTitle VARCHAR(50) NULL,
  ControlSrc VARCHAR(256) NOT NULL,
  ControlType INT NOT NULL DEFAULT 0,
  ViewOrder INT NULL
);

CREATE TABLE Modules (
  ModuleID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  ModuleDefID INT NOT NULL,
  AllTabs TINYINT(1) NOT NULL DEFAULT 0,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  InheritViewPermissions TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE TabModules (
  TabModuleID INT AUTO_INCREMENT PRIMARY KEY,
  TabID INT NOT NULL,
  ModuleID INT NOT NULL,
  ModuleTitle VARCHAR(256) NULL,
  PaneName VARCHAR(50) NOT NULL DEFAULT 'ContentPane',
  ModuleOrder INT NOT NULL DEFAULT 1,
  CacheTime INT NOT NULL DEFAULT 0,
  ContainerSrc VARCHAR(200) NULL,
  Header TEXT NULL,
  Footer TEXT NULL,
  DisplayTitle TINYINT(1) NOT NULL DEFAULT 1,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  UniqueId CHAR(36) NULL,
  KEY IX_TabModules (TabID)
);

CREATE TABLE ModulePermission (
  ModulePermissionID INT AUTO_INCREMENT PRIMARY KEY,
  ModuleID INT NOT NULL,
  PermissionKey VARCHAR(50) NOT NULL,
  RoleID INT NULL,
  UserID INT NULL,
  AllowAccess TINYINT(1) NOT NULL DEFAULT 1,
  KEY IX_ModulePermission (ModuleID)
);

CREATE TABLE ModuleSettings (
  ModuleID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue TEXT NULL,
  PRIMARY KEY (ModuleID, SettingName)
);

CREATE TABLE TabModuleSettings (
  TabModuleID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue TEXT NULL,
  PRIMARY KEY (TabModuleID, SettingName)
);

CREATE TABLE EventLog (
  LogEventID INT AUTO_INCREMENT PRIMARY KEY,
  LogGUID CHAR(36) NOT NULL,
  LogTypeKey VARCHAR(35) NOT NULL,
  LogUserID INT NULL,
  LogUserName VARCHAR(50) NULL,
  LogPortalID INT NULL,
  LogPortalName VARCHAR(100) NULL,
  LogCreateDate DATETIME NOT NULL,
  LogServerName VARCHAR(50) NULL,
  LogProperties LONGTEXT NULL
);

-- A signed-in user's personal values (Services.Personalization): "Personalization:<naming container>:<key>", value as text with its type.
CREATE TABLE Personalization (
  UserID INT NOT NULL,
  ProfileKey VARCHAR(250) NOT NULL,
  ValueType VARCHAR(200) NOT NULL,
  ProfileValue TEXT NULL,
  PRIMARY KEY (UserID, ProfileKey)
);

CREATE TABLE Schedule (
  ScheduleID INT AUTO_INCREMENT PRIMARY KEY,
  TypeFullName VARCHAR(200) NOT NULL,
  TimeLapse INT NOT NULL DEFAULT 1,
  TimeLapseMeasurement VARCHAR(2) NOT NULL DEFAULT 'm',
  Enabled TINYINT(1) NOT NULL DEFAULT 0,
  Servers VARCHAR(2000) NULL,
  FriendlyName VARCHAR(200) NULL
);

CREATE TABLE ScheduleHistory (
  ScheduleHistoryID INT AUTO_INCREMENT PRIMARY KEY,
  ScheduleID INT NOT NULL,
  StartDate DATETIME NOT NULL,
  EndDate DATETIME NULL,
  Succeeded TINYINT(1) NULL,
  LogNotes LONGTEXT NULL,
  Server VARCHAR(150) NULL
);

CREATE TABLE ScheduleItemSettings (
  ScheduleID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue TEXT NULL,
  PRIMARY KEY (ScheduleID, SettingName)
);

CREATE TABLE FolderMappings (
  FolderMappingID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  MappingName VARCHAR(50) NOT NULL,
  FolderProviderType VARCHAR(50) NOT NULL,
  Priority INT NULL
);

CREATE TABLE FolderMappingsSettings (
  FolderMappingID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue TEXT NULL,
  PRIMARY KEY (FolderMappingID, SettingName)
);

CREATE TABLE Folders (
  FolderID INT AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  FolderPath VARCHAR(300) NOT NULL,
  LastUpdated DATETIME NULL,
  FolderMappingID INT NULL,
  ParentID INT NULL,
  UniqueId CHAR(36) NULL,
  VersionGuid CHAR(36) NULL
);

CREATE TABLE FolderPermission (
  FolderPermissionID INT AUTO_INCREMENT PRIMARY KEY,
  FolderID INT NOT NULL,
  PermissionKey VARCHAR(50) NOT NULL,
  RoleID INT NULL,
  UserID INT NULL,
  AllowAccess TINYINT(1) NOT NULL DEFAULT 1
);

CREATE TABLE Files (
  FileId INT AUTO_INCREMENT PRIMARY KEY,
  PortalId INT NULL,
  FileName VARCHAR(246) NOT NULL,
  Extension VARCHAR(100) NOT NULL DEFAULT '',
  Size INT NOT NULL DEFAULT 0,
  ContentType VARCHAR(200) NOT NULL DEFAULT '',
  Folder VARCHAR(300) NULL,
  FolderID INT NOT NULL,
  UniqueId CHAR(36) NULL,
  VersionGuid CHAR(36) NULL,
  LastModificationTime DATETIME NULL,
  CreatedOnDate DATETIME NULL
);

CREATE TABLE Lists (
  EntryID INT AUTO_INCREMENT PRIMARY KEY,
  ListName VARCHAR(50) NOT NULL,
  Value VARCHAR(100) NOT NULL,
  Text VARCHAR(150) NOT NULL,
  ParentID INT NOT NULL DEFAULT 0,
  Level INT NOT NULL DEFAULT 0,
  SortOrder INT NOT NULL DEFAULT 0,
  Description VARCHAR(500) NULL,
  PortalID INT NOT NULL DEFAULT -1
);

CREATE TABLE WebServers (
  ServerID INT AUTO_INCREMENT PRIMARY KEY,
  ServerName VARCHAR(50) NOT NULL,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastActivityDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  URL VARCHAR(255) NULL,
  IISAppName VARCHAR(200) NOT NULL DEFAULT '',
  Enabled TINYINT(1) NOT NULL DEFAULT 1
);

DELIMITER //

-- Registers a module's control: the desktop module and its definition (both named ModuleName) come first.
-- ControlSrc is relative to the site root; ControlKey '' is the view control, 'Settings' the settings control.
CREATE PROCEDURE RegisterModuleControl(IN pModuleName VARCHAR(128), IN pControlKey VARCHAR(50), IN pControlSrc VARCHAR(256), IN pControlTitle VARCHAR(50), IN pControlType INT)
BEGIN
  DECLARE vDesktopModuleID INT;
  DECLARE vModuleDefID INT;
  DECLARE vFolder VARCHAR(256);
  SELECT DesktopModuleID INTO vDesktopModuleID FROM DesktopModules WHERE ModuleName = pModuleName;
  IF vDesktopModuleID IS NULL THEN
    SET vFolder = SUBSTRING_INDEX(pControlSrc, 'DesktopModules/', -1);
    SET vFolder = SUBSTRING(vFolder, 1, GREATEST(0, LENGTH(vFolder) - LENGTH(SUBSTRING_INDEX(vFolder, '/', -1)) - 1));
    INSERT INTO DesktopModules (ModuleName, FriendlyName, FolderName, Description, Version)
      VALUES (pModuleName, pModuleName, vFolder, pModuleName, '01.00.00');
    SET vDesktopModuleID = LAST_INSERT_ID();
  END IF;
  SELECT ModuleDefID INTO vModuleDefID FROM ModuleDefinitions WHERE DesktopModuleID = vDesktopModuleID ORDER BY ModuleDefID LIMIT 1;
  IF vModuleDefID IS NULL THEN
    INSERT INTO ModuleDefinitions (DesktopModuleID, FriendlyName, DefinitionName) VALUES (vDesktopModuleID, pModuleName, pModuleName);
    SET vModuleDefID = LAST_INSERT_ID();
  END IF;
  DELETE FROM ModuleControls WHERE ModuleDefID = vModuleDefID AND ControlKey = pControlKey;
  INSERT INTO ModuleControls (ModuleDefID, ControlKey, ControlTitle, ControlSrc, ControlType)
    VALUES (vModuleDefID, pControlKey, pControlTitle, pControlSrc, pControlType);
END //

DELIMITER ;

-- Follow-up of part 021: the items that the Module Tools page's search action takes from an ISearchable module (one per module and key).
CREATE TABLE SearchItem (
  SearchItemID INT AUTO_INCREMENT PRIMARY KEY,
  ModuleID INT NOT NULL,
  SearchKey VARCHAR(100) NOT NULL,
  Title VARCHAR(200) NULL,
  Description VARCHAR(2000) NULL,
  Author INT NULL,
  PubDate DATETIME NULL,
  Content TEXT NULL,
  GUID VARCHAR(200) NULL,
  ImageFileID INT NULL,
  UNIQUE KEY IX_SearchItem (ModuleID, SearchKey)
);

-- The platform's Log Viewer (an admin page that lists the event log); the seed gives it its page.
CALL RegisterModuleControl('Log Viewer', '', 'DesktopModules/Admin/LogViewer/ViewLog.ascx', 'Log Viewer', 2);
