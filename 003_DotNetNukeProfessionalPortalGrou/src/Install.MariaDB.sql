-- 003 Portal Groups: each portal's group (-1: none; the stand-in's PortalGroups table holds the
-- groups) and the module's controls, a host page.
ALTER TABLE Portals ADD COLUMN IF NOT EXISTS PortalGroupID INT NOT NULL DEFAULT -1;

CALL RegisterModuleControl('Portal Groups', '', 'DesktopModules/PortalGroups/Views/PortalGroupListView.ascx', 'Portal Groups', 3);
CALL RegisterModuleControl('Portal Groups', 'Edit', 'DesktopModules/PortalGroups/Views/EditPortalGroupView.ascx', 'Edit Portal Group', 3);
