-- Seed of the platform stand-in, run after every part's install script: portal 0, its roles and users
-- (host/host123!, admin/admin123!, user1/user123!), host settings, and a page for each registered module.
SET SESSION sql_mode = CONCAT(@@sql_mode, ',NO_AUTO_VALUE_ON_ZERO');

INSERT INTO HostSettings (SettingName, SettingValue) VALUES
  ('GUID', UUID()), ('PerformanceSetting', '0'), ('SMTPServer', ''), ('UseFriendlyUrls', 'N'),
  ('FileExtensions', 'jpg,jpeg,jpe,gif,png,bmp,txt,pdf,doc,docx,xls,xlsx,ppt,pptx,rtf,csv,xml,htm,html,css,zip,mp3,mp4,flv,swf,wmv');

INSERT INTO Roles (RoleID, PortalID, RoleName, Description) VALUES
  (0, 0, 'Administrators', 'Administrators of the portal'),
  (1, 0, 'Registered Users', 'Registered users of the portal'),
  (2, 0, 'Subscribers', 'Subscribers of the portal');

INSERT INTO Users (UserID, Username, FirstName, LastName, DisplayName, Email, IsSuperUser, Password, PasswordSalt) VALUES
  (1, 'host', 'SuperUser', 'Account', 'SuperUser Account', 'host@localhost', 1, SHA2(CONCAT('5d1a0c7e', 'host123!'), 256), '5d1a0c7e'),
  (2, 'admin', 'Administrator', 'Account', 'Administrator Account', 'admin@localhost', 0, SHA2(CONCAT('9b3f21aa', 'admin123!'), 256), '9b3f21aa'),
  (3, 'user1', 'User', 'One', 'User One', 'user1@localhost', 0, SHA2(CONCAT('c4e8d602', 'user123!'), 256), 'c4e8d602');

INSERT INTO UserPortals (UserId, PortalId, Authorised) VALUES (2, 0, 1), (3, 0, 1);
INSERT INTO UserRoles (UserID, RoleID) VALUES (2, 0), (2, 1), (3, 1);
INSERT INTO Profile (UserID, PropertyName, PropertyValue) VALUES
  (1, 'FirstName', 'SuperUser'), (1, 'LastName', 'Account'),
  (2, 'FirstName', 'Administrator'), (2, 'LastName', 'Account'),
  (3, 'FirstName', 'User'), (3, 'LastName', 'One');

INSERT INTO Tabs (TabID, PortalID, TabOrder, TabName, Title, TabPath, IsVisible, Level, UniqueId) VALUES
  (1, 0, 1, 'Home', 'Home', '//Home', 1, 0, UUID()),
  (2, 0, 10001, 'Admin', 'Admin', '//Admin', 1, 0, UUID()),
  (3, 0, 10002, 'Host', 'Host', '//Host', 1, 0, UUID());
INSERT INTO TabPermission (TabID, PermissionKey, RoleID) VALUES (1, 'VIEW', -1), (1, 'EDIT', 0), (2, 'VIEW', 0), (2, 'EDIT', 0);

INSERT INTO Portals (PortalID, PortalName, HomeDirectory, Email, Description, AdministratorId, AdministratorRoleId, RegisteredRoleId,
                     HomeTabId, LoginTabId, UserTabId, UserRegistration, DefaultLanguage, GUID)
  VALUES (0, 'My Website', 'Portals/0', 'admin@localhost', 'Enterprise applications', 2, 0, 1, 1, -1, -1, 2, 'en-US', UUID());
INSERT INTO PortalAlias (PortalID, HTTPAlias, IsPrimary) VALUES (0, 'localhost', 1), (0, '127.0.0.1', 0);

-- A page for every registered module (tabs and modules made by the parts' scripts stay as they are) that has a view control; its view rights follow that control's level
-- (up to edit: all users; admin: Administrators; host: super users only).
SET @firstSeedTab = (SELECT MAX(TabID) FROM Tabs);
SET @firstSeedModule = (SELECT IFNULL(MAX(ModuleID), 0) FROM Modules);
INSERT INTO Tabs (PortalID, TabOrder, TabName, Title, TabPath, IsVisible, Level, UniqueId)
  SELECT 0, 100 + ROW_NUMBER() OVER (ORDER BY dm.DesktopModuleID), dm.ModuleName, dm.FriendlyName, CONCAT('//', REPLACE(dm.ModuleName, ' ', '')), 1, 0, UUID()
  FROM DesktopModules dm
  WHERE EXISTS (SELECT 1 FROM ModuleDefinitions md JOIN ModuleControls mc ON mc.ModuleDefID = md.ModuleDefID AND mc.ControlKey = '' WHERE md.DesktopModuleID = dm.DesktopModuleID);

INSERT INTO Modules (PortalID, ModuleDefID, InheritViewPermissions)
  SELECT 0, MIN(md.ModuleDefID), 1
  FROM DesktopModules dm JOIN ModuleDefinitions md ON md.DesktopModuleID = dm.DesktopModuleID
  JOIN Tabs t ON t.TabName = dm.ModuleName AND t.PortalID = 0 AND t.TabID > @firstSeedTab
  GROUP BY dm.DesktopModuleID ORDER BY dm.DesktopModuleID;

INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder, UniqueId)
  SELECT t.TabID, m.ModuleID, dm.FriendlyName, 'ContentPane', 1, UUID()
  FROM Modules m JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID
  JOIN Tabs t ON t.TabName = dm.ModuleName AND t.PortalID = 0 AND t.TabID > @firstSeedTab
  WHERE m.ModuleID > @firstSeedModule;

INSERT INTO TabPermission (TabID, PermissionKey, RoleID)
  SELECT tm.TabID, 'VIEW', CASE WHEN mc.ControlType = 2 THEN 0 ELSE -1 END
  FROM TabModules tm JOIN Modules m ON m.ModuleID = tm.ModuleID JOIN ModuleControls mc ON mc.ModuleDefID = m.ModuleDefID AND mc.ControlKey = ''
  WHERE mc.ControlType < 3 AND tm.TabID > @firstSeedTab;
INSERT INTO TabPermission (TabID, PermissionKey, RoleID) SELECT TabID, 'EDIT', 0 FROM Tabs WHERE TabID > @firstSeedTab;
INSERT INTO ModulePermission (ModuleID, PermissionKey, RoleID) SELECT ModuleID, 'EDIT', 0 FROM Modules;
