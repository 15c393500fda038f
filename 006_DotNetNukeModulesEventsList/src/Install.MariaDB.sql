-- Events list (006) and the stand-in for the Events module it lists (stubs/DotNetNuke.Modules.Events): the events
-- and master links of Events module instances, their procedures, and the list module's controls.

CREATE TABLE IF NOT EXISTS Events (
    EventID INT AUTO_INCREMENT PRIMARY KEY,
    ModuleID INT NOT NULL,
    EventDateBegin DATE NOT NULL,
    EventDateEnd DATE NOT NULL,
    EventTimeBegin DATETIME NOT NULL,
    EventName NVARCHAR(100) NOT NULL,
    EventDesc TEXT NULL,
    KEY IX_Events (ModuleID, EventDateBegin)
);

-- Master module ModuleID also shows the events of module SubEventID.
CREATE TABLE IF NOT EXISTS EventsMaster (
    MasterID INT AUTO_INCREMENT PRIMARY KEY,
    ModuleID INT NOT NULL,
    SubEventID INT NOT NULL,
    UNIQUE KEY IX_EventsMaster (ModuleID, SubEventID)
);

DELIMITER //

-- An Events module's title on its page, else "Events <ModuleID>".
CREATE OR REPLACE FUNCTION Events_ModuleTitle(p_ModuleID INT) RETURNS NVARCHAR(256) READS SQL DATA
BEGIN
    RETURN COALESCE((SELECT tm.ModuleTitle FROM TabModules tm WHERE tm.ModuleID = p_ModuleID ORDER BY tm.TabModuleID LIMIT 1), CONCAT('Events ', p_ModuleID));
END //

CREATE OR REPLACE PROCEDURE Events_EventsGetByRange(p_ModuleID INT, p_BeginDate DATE, p_EndDate DATE)
BEGIN
    SELECT * FROM Events WHERE ModuleID = p_ModuleID AND EventDateEnd >= p_BeginDate AND EventDateBegin <= p_EndDate
        ORDER BY EventTimeBegin;
END //

CREATE OR REPLACE PROCEDURE Events_MasterAssignedModules(p_ModuleID INT)
BEGIN
    SELECT em.MasterID, em.ModuleID, em.SubEventID, Events_ModuleTitle(em.SubEventID) AS SubEventTitle FROM EventsMaster em
        WHERE em.ModuleID = p_ModuleID ORDER BY em.SubEventID;
END //

-- Module p_SubEventID as seen from module p_ModuleID (MasterID -1 when they are not linked).
CREATE OR REPLACE PROCEDURE Events_MasterGet(p_ModuleID INT, p_SubEventID INT)
BEGIN
    SELECT IFNULL((SELECT em.MasterID FROM EventsMaster em WHERE em.ModuleID = p_ModuleID AND em.SubEventID = p_SubEventID), -1) AS MasterID,
        p_ModuleID AS ModuleID, p_SubEventID AS SubEventID, Events_ModuleTitle(p_SubEventID) AS SubEventTitle;
END //

-- The portal's Events module instances other than p_ModuleID.
CREATE OR REPLACE PROCEDURE Events_MasterAvailableModules(p_PortalID INT, p_ModuleID INT)
BEGIN
    SELECT -1 AS MasterID, p_ModuleID AS ModuleID, m.ModuleID AS SubEventID, Events_ModuleTitle(m.ModuleID) AS SubEventTitle FROM Modules m
        JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID
        JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID
        WHERE dm.ModuleName = 'Events' AND m.PortalID = p_PortalID AND m.ModuleID <> p_ModuleID AND m.IsDeleted = 0
        ORDER BY m.ModuleID;
END //

DELIMITER ;

CALL RegisterModuleControl('Events List', '', 'DesktopModules/EventsList/EventsList.ascx', 'Events List', 0);
CALL RegisterModuleControl('Events List', 'Settings', 'DesktopModules/EventsList/EventsListSettings.ascx', 'Events List Settings', 2);

-- Sample data: the Events module (its own controls are not in this program, so its instances sit on no page)
-- with three instances. "Events 1" is a master that also shows "Events 2", which in turn shows "Events 3".
INSERT INTO DesktopModules (ModuleName, FriendlyName, FolderName, Description, Version) VALUES ('Events', 'Events', 'Events', 'Events', '01.00.00');
INSERT INTO ModuleDefinitions (DesktopModuleID, FriendlyName, DefinitionName) VALUES (LAST_INSERT_ID(), 'Events', 'Events');
SET @EventsDefID = LAST_INSERT_ID();
INSERT INTO Modules (PortalID, ModuleDefID) VALUES (0, @EventsDefID);
SET @Events1 = LAST_INSERT_ID();
INSERT INTO Modules (PortalID, ModuleDefID) VALUES (0, @EventsDefID);
SET @Events2 = LAST_INSERT_ID();
INSERT INTO Modules (PortalID, ModuleDefID) VALUES (0, @EventsDefID);
SET @Events3 = LAST_INSERT_ID();
INSERT INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (@Events1, 'masterEvent', 'True'), (@Events2, 'masterEvent', 'True');
INSERT INTO EventsMaster (ModuleID, SubEventID) VALUES (@Events1, @Events2), (@Events2, @Events3);
INSERT INTO Events (ModuleID, EventDateBegin, EventDateEnd, EventTimeBegin, EventName, EventDesc) VALUES
    (@Events1, CURDATE() - INTERVAL 10 DAY, CURDATE() - INTERVAL 10 DAY, CURDATE() - INTERVAL 10 DAY + INTERVAL 9 HOUR, 'Spring fair', 'Stands and music in the park'),
    (@Events1, CURDATE() + INTERVAL 2 DAY, CURDATE() + INTERVAL 2 DAY, CURDATE() + INTERVAL 2 DAY + INTERVAL 10 HOUR, 'Board meeting', 'Quarterly figures'),
    (@Events1, CURDATE() + INTERVAL 20 DAY, CURDATE() + INTERVAL 21 DAY, CURDATE() + INTERVAL 20 DAY + INTERVAL 18 HOUR, 'Summer party', 'On the roof terrace'),
    (@Events2, CURDATE() + INTERVAL 5 DAY, CURDATE() + INTERVAL 5 DAY, CURDATE() + INTERVAL 5 DAY + INTERVAL 12 HOUR, 'Team lunch', 'At the corner bistro'),
    (@Events3, CURDATE() + INTERVAL 7 DAY, CURDATE() + INTERVAL 7 DAY, CURDATE() + INTERVAL 7 DAY + INTERVAL 15 HOUR, 'Release day', 'Version 2 goes out'),
    (@Events1, CURDATE() + INTERVAL 200 DAY, CURDATE() + INTERVAL 200 DAY, CURDATE() + INTERVAL 200 DAY + INTERVAL 9 HOUR, 'Annual meeting', 'Far ahead');
