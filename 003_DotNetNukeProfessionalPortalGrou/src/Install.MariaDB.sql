-- 003 Portal Groups: each portal's group (-1: none; the stand-in's PortalGroups table holds the
-- groups) and the module's controls, a host page.
ALTER TABLE Portals ADD COLUMN IF NOT EXISTS PortalGroupID INT NOT NULL DEFAULT -1;

CALL RegisterModuleControl('Portal Groups', '', 'DesktopModules/PortalGroups/Views/PortalGroupListView.ascx', 'Portal Groups', 3);
CALL RegisterModuleControl('Portal Groups', 'Edit', 'DesktopModules/PortalGroups/Views/EditPortalGroupView.ascx', 'Edit Portal Group', 3);

-- A second and a third portal, each with an alias and a user of its own (user2/user123!, user3/user123!),
-- so that groups can be made.
INSERT INTO Portals (PortalID, PortalName, HomeDirectory, Email, Description, HomeTabId, LoginTabId, UserTabId, DefaultLanguage, GUID) VALUES
  (1, 'Second Website', 'Portals/1', 'admin@localhost', 'Second portal', -1, -1, -1, 'en-US', UUID()),
  (2, 'Third Website', 'Portals/2', 'admin@localhost', 'Third portal', -1, -1, -1, 'en-US', UUID());
INSERT INTO PortalAlias (PortalID, HTTPAlias, IsPrimary) VALUES (1, 'localhost/second', 0), (2, 'localhost/third', 0);
INSERT INTO Users (UserID, Username, FirstName, LastName, DisplayName, Email, Password, PasswordSalt) VALUES
  (102, 'user2', 'User', 'Two', 'User Two', 'user2@localhost', SHA2(CONCAT('7a61e0b3', 'user123!'), 256), '7a61e0b3'),
  (103, 'user3', 'User', 'Three', 'User Three', 'user3@localhost', SHA2(CONCAT('e2d94c18', 'user123!'), 256), 'e2d94c18');
INSERT INTO UserPortals (UserId, PortalId, Authorised) VALUES (102, 1, 1), (103, 2, 1);
