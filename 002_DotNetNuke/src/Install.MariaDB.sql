-- 002 HTML Pro: content versions, the workflow log, the module's own workflows and their migration into content workflows.
-- Also the platform's content items, content workflows, page versions and tab settings, which only this part uses.

CREATE TABLE IF NOT EXISTS ContentTypes (
  ContentTypeID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ContentType VARCHAR(100) NOT NULL
);
INSERT INTO ContentTypes (ContentType) SELECT t.Name FROM (SELECT 'Tab' AS Name UNION ALL SELECT 'Module') t
  WHERE NOT EXISTS (SELECT 1 FROM ContentTypes c WHERE c.ContentType = t.Name);

CREATE TABLE IF NOT EXISTS ContentItems (
  ContentItemID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Content LONGTEXT NULL,
  ContentTypeID INT NULL,
  TabID INT NOT NULL DEFAULT -1,
  ModuleID INT NOT NULL DEFAULT -1,
  ContentKey VARCHAR(250) NULL,
  Indexed TINYINT(1) NOT NULL DEFAULT 0,
  StateID INT NULL,
  KEY IX_ContentItems_ModuleID (ModuleID)
);

-- A tab is a content item with a workflow state.
ALTER TABLE Tabs ADD COLUMN IF NOT EXISTS ContentItemID INT NULL, ADD COLUMN IF NOT EXISTS StateID INT NULL;

CREATE TABLE IF NOT EXISTS TabSettings (
  TabID INT NOT NULL,
  SettingName VARCHAR(50) NOT NULL,
  SettingValue VARCHAR(2000) NULL,
  PRIMARY KEY (TabID, SettingName)
);

CREATE TABLE IF NOT EXISTS ContentWorkflows (
  WorkflowID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  WorkflowName VARCHAR(40) NOT NULL,
  Description VARCHAR(256) NULL,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0,
  StartAfterCreating TINYINT(1) NOT NULL DEFAULT 1,
  StartAfterEditing TINYINT(1) NOT NULL DEFAULT 1,
  DispositionEnabled TINYINT(1) NOT NULL DEFAULT 0,
  WorkflowKey VARCHAR(40) NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS ContentWorkflowStates (
  StateID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WorkflowID INT NOT NULL,
  StateName VARCHAR(40) NOT NULL,
  `Order` INT NOT NULL,
  IsActive TINYINT(1) NOT NULL DEFAULT 1,
  SendEmail TINYINT(1) NOT NULL DEFAULT 0,
  SendMessage TINYINT(1) NOT NULL DEFAULT 1,
  IsDisposalState TINYINT(1) NOT NULL DEFAULT 0,
  OnCompleteMessageSubject VARCHAR(256) NOT NULL DEFAULT '',
  OnCompleteMessageBody VARCHAR(1024) NOT NULL DEFAULT '',
  OnDiscardMessageSubject VARCHAR(256) NOT NULL DEFAULT '',
  OnDiscardMessageBody VARCHAR(1024) NOT NULL DEFAULT '',
  IsSystem TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS ContentWorkflowStatePermission (
  WorkflowStatePermissionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  StateID INT NOT NULL,
  PermissionID INT NOT NULL,
  AllowAccess TINYINT(1) NOT NULL,
  RoleID INT NULL,
  UserID INT NULL
);

CREATE TABLE IF NOT EXISTS TabVersions (
  TabVersionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TabID INT NOT NULL,
  Version INT NOT NULL,
  TimeStamp DATETIME NOT NULL,
  IsPublished TINYINT(1) NOT NULL DEFAULT 0,
  CreatedByUserID INT NULL,
  CreatedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Action: 0 added, 1 modified, 2 deleted.
CREATE TABLE IF NOT EXISTS TabVersionDetails (
  TabVersionDetailID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TabVersionID INT NOT NULL,
  ModuleID INT NOT NULL,
  ModuleVersion INT NOT NULL,
  PaneName VARCHAR(50) NULL,
  ModuleOrder INT NOT NULL DEFAULT 0,
  Action INT NOT NULL,
  CreatedByUserID INT NULL,
  CreatedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE HtmlText (
  ItemID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ModuleID INT NOT NULL,
  Content LONGTEXT NULL,
  Summary LONGTEXT NULL,
  Version INT NOT NULL,
  StateID INT NULL,
  IsPublished TINYINT(1) NOT NULL DEFAULT 1,
  PublishDate DATETIME NULL,
  CreatedByUserID INT NULL,
  CreatedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastModifiedByUserID INT NULL,
  LastModifiedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  KEY IX_HtmlText_ModuleID (ModuleID, Version)
);

CREATE TABLE HtmlTextLog (
  HtmlTextLogID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ItemID INT NOT NULL,
  StateID INT NOT NULL,
  Comment VARCHAR(4000) NULL,
  Approved TINYINT(1) NOT NULL,
  CreatedByUserID INT NOT NULL,
  CreatedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE TABLE Workflow (
  WorkflowID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  PortalID INT NULL,
  WorkflowName VARCHAR(50) NOT NULL,
  Description VARCHAR(2000) NULL,
  IsDeleted TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE WorkflowStates (
  StateID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  WorkflowID INT NOT NULL,
  StateName VARCHAR(50) NOT NULL,
  `Order` INT NOT NULL,
  IsActive TINYINT(1) NOT NULL DEFAULT 1,
  Notify TINYINT(1) NOT NULL DEFAULT 1,
  NotifyAdmin TINYINT(1) NOT NULL DEFAULT 0
);

CREATE TABLE WorkflowStatePermission (
  WorkflowStatePermissionID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  StateID INT NOT NULL,
  PermissionID INT NOT NULL,
  AllowAccess TINYINT(1) NOT NULL,
  RoleID INT NULL,
  UserID INT NULL,
  CreatedByUserID INT NULL,
  CreatedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastModifiedByUserID INT NULL,
  LastModifiedOnDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- The platform's permission keys of a workflow state.
CREATE TABLE WorkflowPermissionKeys (
  PermissionID INT NOT NULL PRIMARY KEY,
  PermissionCode VARCHAR(50) NOT NULL,
  PermissionKey VARCHAR(50) NOT NULL,
  PermissionName VARCHAR(50) NOT NULL
);
INSERT INTO WorkflowPermissionKeys VALUES (1, 'SYSTEM_WORKFLOWSTATE', 'REVIEW', 'Review Content');

DELIMITER //

CREATE PROCEDURE GetHtmlText(IN p_ModuleID INT, IN p_ItemID INT)
BEGIN
  SELECT h.*, m.PortalID FROM HtmlText h JOIN Modules m ON m.ModuleID = h.ModuleID WHERE h.ModuleID = p_ModuleID AND h.ItemID = p_ItemID;
END //

CREATE PROCEDURE GetTopHtmlText(IN p_ModuleID INT, IN p_IsPublished TINYINT(1))
BEGIN
  SELECT h.*, m.PortalID FROM HtmlText h JOIN Modules m ON m.ModuleID = h.ModuleID
  WHERE h.ModuleID = p_ModuleID AND (p_IsPublished = 0 OR h.IsPublished = 1) ORDER BY h.Version DESC LIMIT 1;
END //

CREATE PROCEDURE GetAllHtmlText(IN p_ModuleID INT)
BEGIN
  SELECT h.*, m.PortalID FROM HtmlText h JOIN Modules m ON m.ModuleID = h.ModuleID WHERE h.ModuleID = p_ModuleID ORDER BY h.Version DESC;
END //

-- Adds the next version of the module's content and keeps at most p_History versions (all when p_History is 0 or less).
CREATE PROCEDURE AddHtmlText(IN p_ModuleID INT, IN p_Content LONGTEXT, IN p_Summary LONGTEXT, IN p_StateID INT, IN p_IsPublished TINYINT(1),
                             IN p_PublishDate DATETIME, IN p_CreatedByUserID INT, IN p_History INT)
BEGIN
  DECLARE v_Version INT;
  DECLARE v_ItemID INT;
  SELECT IFNULL(MAX(Version), 0) + 1 INTO v_Version FROM HtmlText WHERE ModuleID = p_ModuleID;
  INSERT INTO HtmlText (ModuleID, Content, Summary, Version, StateID, IsPublished, PublishDate, CreatedByUserID, CreatedOnDate, LastModifiedByUserID, LastModifiedOnDate)
  VALUES (p_ModuleID, p_Content, p_Summary, v_Version, p_StateID, p_IsPublished, p_PublishDate, p_CreatedByUserID, NOW(), p_CreatedByUserID, NOW());
  SET v_ItemID = LAST_INSERT_ID();
  IF p_History > 0 THEN
    DELETE FROM HtmlText WHERE ModuleID = p_ModuleID AND Version <= v_Version - p_History;
  END IF;
  SELECT v_ItemID;
END //

CREATE PROCEDURE UpdateHtmlText(IN p_ItemID INT, IN p_Content LONGTEXT, IN p_Summary LONGTEXT, IN p_StateID INT, IN p_IsPublished TINYINT(1),
                                IN p_PublishDate DATETIME, IN p_LastModifiedByUserID INT)
BEGIN
  UPDATE HtmlText SET Content = p_Content, Summary = p_Summary, StateID = p_StateID, IsPublished = p_IsPublished, PublishDate = p_PublishDate,
         LastModifiedByUserID = p_LastModifiedByUserID, LastModifiedOnDate = NOW()
  WHERE ItemID = p_ItemID;
END //

CREATE PROCEDURE DeleteHtmlText(IN p_ModuleID INT, IN p_ItemID INT)
BEGIN
  DELETE FROM HtmlText WHERE ModuleID = p_ModuleID AND ItemID = p_ItemID;
END //

CREATE PROCEDURE GetHtmlTextLog(IN p_ItemID INT)
BEGIN
  SELECT l.ItemID, l.StateID, s.StateName, l.Comment, l.Approved, l.CreatedByUserID, u.DisplayName, l.CreatedOnDate
  FROM HtmlTextLog l LEFT JOIN WorkflowStates s ON s.StateID = l.StateID LEFT JOIN Users u ON u.UserID = l.CreatedByUserID
  WHERE l.ItemID = p_ItemID ORDER BY l.CreatedOnDate DESC, l.HtmlTextLogID DESC;
END //

CREATE PROCEDURE AddHtmlTextLog(IN p_ItemID INT, IN p_StateID INT, IN p_Comment VARCHAR(4000), IN p_Approved TINYINT(1), IN p_CreatedByUserID INT)
BEGIN
  INSERT INTO HtmlTextLog (ItemID, StateID, Comment, Approved, CreatedByUserID, CreatedOnDate)
  VALUES (p_ItemID, p_StateID, p_Comment, p_Approved, p_CreatedByUserID, NOW());
END //

CREATE PROCEDURE GetWorkflows(IN p_PortalID INT)
BEGIN
  SELECT w.PortalID, w.WorkflowID, w.WorkflowName, w.Description, w.IsDeleted
  FROM Workflow w WHERE w.PortalID = p_PortalID OR w.PortalID IS NULL ORDER BY w.WorkflowName;
END //

CREATE PROCEDURE GetWorkflowStatePermissionsByStateID(IN p_StateID INT)
BEGIN
  SELECT p.WorkflowStatePermissionID, p.StateID, p.PermissionID, IFNULL(p.RoleID, -4) AS RoleID, p.AllowAccess, IFNULL(p.UserID, -1) AS UserID,
         k.PermissionCode, k.PermissionKey, k.PermissionName, r.RoleName, u.Username, u.DisplayName
  FROM WorkflowStatePermission p JOIN WorkflowPermissionKeys k ON k.PermissionID = p.PermissionID
  LEFT JOIN Roles r ON r.RoleID = p.RoleID LEFT JOIN Users u ON u.UserID = p.UserID
  WHERE p.StateID = p_StateID;
END //

-- Copies each HTML workflow that has no content workflow of the same name in its portal, with its states and their permissions.
CREATE PROCEDURE MoveHTMLWorkflowsToContentWorkflow()
BEGIN
  INSERT INTO ContentWorkflows (PortalID, WorkflowName, Description, IsDeleted, StartAfterCreating, StartAfterEditing, DispositionEnabled, WorkflowKey)
  SELECT w.PortalID, w.WorkflowName, w.Description, w.IsDeleted, 0, 0, 0, ''
  FROM Workflow w
  WHERE w.PortalID IS NOT NULL
    AND NOT EXISTS (SELECT 1 FROM ContentWorkflows c WHERE c.PortalID = w.PortalID AND c.WorkflowName = w.WorkflowName);

  INSERT INTO ContentWorkflowStates (WorkflowID, StateName, `Order`, IsActive, SendEmail, SendMessage, IsDisposalState, OnCompleteMessageSubject,
                                     OnCompleteMessageBody, OnDiscardMessageSubject, OnDiscardMessageBody, IsSystem)
  SELECT c.WorkflowID, s.StateName, s.`Order`, s.IsActive, s.Notify, s.Notify, 0, '', '', '', '', 0
  FROM WorkflowStates s JOIN Workflow w ON w.WorkflowID = s.WorkflowID
  JOIN ContentWorkflows c ON c.PortalID = w.PortalID AND c.WorkflowName = w.WorkflowName
  WHERE NOT EXISTS (SELECT 1 FROM ContentWorkflowStates cs WHERE cs.WorkflowID = c.WorkflowID AND cs.StateName = s.StateName);

  INSERT INTO ContentWorkflowStatePermission (StateID, PermissionID, AllowAccess, RoleID, UserID)
  SELECT cs.StateID, p.PermissionID, p.AllowAccess, p.RoleID, p.UserID
  FROM WorkflowStatePermission p JOIN WorkflowStates s ON s.StateID = p.StateID JOIN Workflow w ON w.WorkflowID = s.WorkflowID
  JOIN ContentWorkflows c ON c.PortalID = w.PortalID AND c.WorkflowName = w.WorkflowName
  JOIN ContentWorkflowStates cs ON cs.WorkflowID = c.WorkflowID AND cs.StateName = s.StateName
  WHERE NOT EXISTS (SELECT 1 FROM ContentWorkflowStatePermission x WHERE x.StateID = cs.StateID AND x.PermissionID = p.PermissionID
                    AND IFNULL(x.RoleID, -4) = IFNULL(p.RoleID, -4) AND IFNULL(x.UserID, -1) = IFNULL(p.UserID, -1));
END //

-- The notifications the HTML workflow sent to reviewers are dropped before the move; this host keeps no notifications.
CREATE PROCEDURE DeleteHtmlWorkflowNotifications()
BEGIN
END //

-- The tabs whose HTML modules use an HTML workflow (module setting WorkflowID), and whether all their latest versions are published.
CREATE PROCEDURE GetWorkflowMigrationTabDetails()
BEGIN
  SELECT t.PortalID, t.TabID, CAST(ms.SettingValue AS SIGNED) AS WorkflowID,
         MIN(IFNULL((SELECT h.IsPublished FROM HtmlText h WHERE h.ModuleID = m.ModuleID ORDER BY h.Version DESC LIMIT 1), 1)) AS AllPublished
  FROM Tabs t JOIN TabModules tm ON tm.TabID = t.TabID JOIN Modules m ON m.ModuleID = tm.ModuleID
  JOIN ModuleSettings ms ON ms.ModuleID = m.ModuleID AND ms.SettingName = 'WorkflowID'
  GROUP BY t.PortalID, t.TabID, CAST(ms.SettingValue AS SIGNED);
END //

-- Each HTML workflow with the content workflow of the same name in its portal (-1 when there is none).
CREATE PROCEDURE GetWorkflowMigrationMatches()
BEGIN
  SELECT w.PortalID, w.WorkflowID AS OldWorkflowID, IFNULL(c.WorkflowID, -1) AS NewWorkflowID
  FROM Workflow w LEFT JOIN ContentWorkflows c ON c.PortalID = w.PortalID AND c.WorkflowName = w.WorkflowName
  WHERE w.PortalID IS NOT NULL;
END //

DELIMITER ;

-- The module: view for everybody, edit for editors. Its friendly name and definition are the ones the code looks up.
CALL RegisterModuleControl('DORVATOR_HTML', '', 'DesktopModules/HTML/HtmlModule.ascx', 'HTML Pro', -1);
CALL RegisterModuleControl('DORVATOR_HTML', 'Edit', 'DesktopModules/HTML/EditHtml.ascx', 'Edit Content', 1);
UPDATE DesktopModules SET FriendlyName = 'HTML Pro', BusinessControllerClass = 'DotNetNuke.Professional.HtmlPro.HtmlTextController, DotNetNuke.Professional.HtmlPro'
  WHERE ModuleName = 'DORVATOR_HTML';
UPDATE ModuleDefinitions SET FriendlyName = 'Text/HTML'
  WHERE DesktopModuleID = (SELECT DesktopModuleID FROM DesktopModules WHERE ModuleName = 'DORVATOR_HTML');

-- An HTML module with published content on the home page (tab 1, which the seed makes).
INSERT INTO Modules (PortalID, ModuleDefID, InheritViewPermissions)
  SELECT 0, ModuleDefID, 1 FROM ModuleDefinitions WHERE FriendlyName = 'Text/HTML';
SET @homeHtmlModuleId = LAST_INSERT_ID();
INSERT INTO TabModules (TabID, ModuleID, ModuleTitle, PaneName, ModuleOrder, UniqueId) VALUES (1, @homeHtmlModuleId, 'Welcome', 'ContentPane', 0, UUID());
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@homeHtmlModuleId, 'HtmlText_ReplaceTokens', 'True');
INSERT INTO HtmlText (ModuleID, Content, Summary, Version, StateID, IsPublished, CreatedByUserID, LastModifiedByUserID)
  VALUES (@homeHtmlModuleId, '&lt;h2&gt;Welcome&lt;/h2&gt;&lt;p&gt;This page is [Portal:PortalName].&lt;/p&gt;', '', 1, NULL, 1, 1, 1);

DELIMITER //
-- Grants a role a permission (by key) on a content workflow state, once.
CREATE PROCEDURE AddContentWorkflowStatePermission(IN p_StateID INT, IN p_PermissionKey VARCHAR(50), IN p_RoleID INT)
BEGIN
  INSERT INTO ContentWorkflowStatePermission (StateID, PermissionID, AllowAccess, RoleID, UserID)
  SELECT p_StateID, k.PermissionID, 1, p_RoleID, NULL FROM WorkflowPermissionKeys k
  WHERE k.PermissionKey = p_PermissionKey
    AND NOT EXISTS (SELECT 1 FROM ContentWorkflowStatePermission x WHERE x.StateID = p_StateID AND x.PermissionID = k.PermissionID AND x.RoleID = p_RoleID);
END //
DELIMITER ;

-- The host's tools of a module's business controller (export, import, search documents, upgrade), which this module's jobs use.
CALL RegisterModuleControl('Module Tools', '', 'DesktopModules/Admin/Modules/ModuleTools.ascx', 'Module Tools', 3);
