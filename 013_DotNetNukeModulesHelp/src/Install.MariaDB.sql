-- Help tutorials: tutorials, the categories of the companion category module, the tutorial-category link with
-- the tutorial's view order in each category, and their procedures.

CREATE TABLE IF NOT EXISTS Help_Tutorials (
    TutorialID INT AUTO_INCREMENT PRIMARY KEY,
    TutorialGUID CHAR(36) NOT NULL,
    ModuleID INT NOT NULL,
    Title NVARCHAR(255) NOT NULL,
    ProductImage NVARCHAR(255) NULL,
    Featured BIT NOT NULL DEFAULT 0,
    KeyWords NVARCHAR(255) NULL,
    DownloadName NVARCHAR(255) NULL,
    ShortDesc TEXT NULL,
    Archive BIT NOT NULL DEFAULT 0,
    Description TEXT NULL
);

CREATE TABLE IF NOT EXISTS Help_Categories (
    CategoryID INT AUTO_INCREMENT PRIMARY KEY,
    CategoryGUID CHAR(36) NOT NULL,
    ModuleID INT NOT NULL,
    Name NVARCHAR(255) NOT NULL,
    Description NVARCHAR(2000) NULL,
    Image NVARCHAR(255) NULL,
    KeyWords NVARCHAR(255) NULL,
    ViewOrder INT NOT NULL DEFAULT 0,
    Level INT NOT NULL DEFAULT 0,
    Parent INT NOT NULL DEFAULT -1,
    Visible BIT NOT NULL DEFAULT 1,
    Deleted BIT NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS Help_TutorialCategories (
    TutorialID INT NOT NULL,
    CategoryID INT NOT NULL,
    ViewOrder INT NOT NULL DEFAULT 0,
    PRIMARY KEY (TutorialID, CategoryID)
);

DELIMITER //

CREATE OR REPLACE PROCEDURE Help_GetTutorial(p_TutorialID INT)
BEGIN
    SELECT t.*, 0 AS ViewOrder FROM Help_Tutorials t WHERE t.TutorialID = p_TutorialID;
END //

CREATE OR REPLACE PROCEDURE Help_AddTutorial(p_ModuleID INT, p_Title NVARCHAR(255), p_ProductImage NVARCHAR(255), p_Featured BIT,
    p_KeyWords NVARCHAR(255), p_DownloadName NVARCHAR(255), p_ShortDesc TEXT, p_Archive BIT, p_Description TEXT)
BEGIN
    INSERT INTO Help_Tutorials (TutorialGUID, ModuleID, Title, ProductImage, Featured, KeyWords, DownloadName, ShortDesc, Archive, Description)
        VALUES (UUID(), p_ModuleID, p_Title, p_ProductImage, p_Featured, p_KeyWords, p_DownloadName, p_ShortDesc, p_Archive, p_Description);
    SELECT LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE Help_UpdateTutorial(p_TutorialID INT, p_ModuleID INT, p_Title NVARCHAR(255), p_ProductImage NVARCHAR(255), p_Featured BIT,
    p_KeyWords NVARCHAR(255), p_DownloadName NVARCHAR(255), p_ShortDesc TEXT, p_Archive BIT, p_Description TEXT)
BEGIN
    UPDATE Help_Tutorials SET ModuleID = p_ModuleID, Title = p_Title, ProductImage = p_ProductImage, Featured = p_Featured, KeyWords = p_KeyWords,
        DownloadName = p_DownloadName, ShortDesc = p_ShortDesc, Archive = p_Archive, Description = p_Description
        WHERE TutorialID = p_TutorialID;
END //

CREATE OR REPLACE PROCEDURE Help_DeleteTutorial(p_TutorialID INT)
BEGIN
    DELETE FROM Help_TutorialCategories WHERE TutorialID = p_TutorialID;
    DELETE FROM Help_Tutorials WHERE TutorialID = p_TutorialID;
END //

CREATE OR REPLACE PROCEDURE Help_ListTutorials(p_CategoryID INT)
BEGIN
    SELECT t.*, tc.ViewOrder FROM Help_Tutorials t JOIN Help_TutorialCategories tc ON tc.TutorialID = t.TutorialID
        WHERE tc.CategoryID = p_CategoryID ORDER BY tc.ViewOrder, t.TutorialID;
END //

CREATE OR REPLACE PROCEDURE Help_SearchTutorials(p_SearchText NVARCHAR(255))
BEGIN
    SELECT t.*, 0 AS ViewOrder FROM Help_Tutorials t
        WHERE CONCAT_WS(' ', t.Title, t.ShortDesc, t.Description, t.KeyWords) LIKE CONCAT('%', p_SearchText, '%')
        ORDER BY t.Title;
END //

CREATE OR REPLACE PROCEDURE Help_GetTutorialCategories(p_TutorialID INT)
BEGIN
    SELECT CategoryID FROM Help_TutorialCategories WHERE TutorialID = p_TutorialID ORDER BY CategoryID;
END //

CREATE OR REPLACE PROCEDURE Help_AddTutorialToCategory(p_TutorialID INT, p_CategoryID INT, p_ViewOrder INT)
BEGIN
    INSERT IGNORE INTO Help_TutorialCategories (TutorialID, CategoryID, ViewOrder) VALUES (p_TutorialID, p_CategoryID, p_ViewOrder);
END //

CREATE OR REPLACE PROCEDURE Help_DeleteTutorialCategory(p_TutorialID INT, p_CategoryID INT)
BEGIN
    DELETE FROM Help_TutorialCategories WHERE TutorialID = p_TutorialID AND CategoryID = p_CategoryID;
END //

CREATE OR REPLACE PROCEDURE Help_UpdateTutorialViewOrder(p_TutorialID INT, p_CategoryID INT, p_ViewOrder INT)
BEGIN
    UPDATE Help_TutorialCategories SET ViewOrder = p_ViewOrder WHERE TutorialID = p_TutorialID AND CategoryID = p_CategoryID;
END //

CREATE OR REPLACE PROCEDURE Help_GetCategoriesActive(p_ModuleID INT)
BEGIN
    SELECT c.*, c.ViewOrder AS `Order` FROM Help_Categories c WHERE c.ModuleID = p_ModuleID AND c.Deleted = 0 ORDER BY c.Level, c.ViewOrder, c.CategoryID;
END //

CREATE OR REPLACE PROCEDURE Help_GetCategory(p_CategoryID INT)
BEGIN
    SELECT c.*, c.ViewOrder AS `Order` FROM Help_Categories c WHERE c.CategoryID = p_CategoryID;
END //

DELIMITER ;

CALL RegisterModuleControl('Help', '', 'DesktopModules/Help/Help.ascx', 'Help', 0);
CALL RegisterModuleControl('Help', 'Edit', 'DesktopModules/Help/EditHelp.ascx', 'Edit Tutorial', 1);
CALL RegisterModuleControl('Help', 'Settings', 'DesktopModules/Help/Settings.ascx', 'Help Settings', 2);

-- The companion category module is not in this program: when the site places a Help module on a page, it gets
-- a small category set of its own (a parent with a child, and a second top-level category), and its
-- CategoryModuleID setting points at itself.
DELIMITER //
CREATE OR REPLACE TRIGGER Help_SampleCategories AFTER INSERT ON TabModules FOR EACH ROW
BEGIN
    IF EXISTS (SELECT 1 FROM Modules m JOIN ModuleDefinitions md ON md.ModuleDefID = m.ModuleDefID JOIN DesktopModules dm ON dm.DesktopModuleID = md.DesktopModuleID
               WHERE m.ModuleID = NEW.ModuleID AND dm.ModuleName = 'Help')
       AND NOT EXISTS (SELECT 1 FROM Help_Categories c WHERE c.ModuleID = NEW.ModuleID) THEN
        INSERT INTO Help_Categories (CategoryGUID, ModuleID, Name, Description, ViewOrder, Level, Parent)
            VALUES (UUID(), NEW.ModuleID, 'Getting started', 'First steps with the site', 0, 0, -1);
        INSERT INTO Help_Categories (CategoryGUID, ModuleID, Name, Description, ViewOrder, Level, Parent)
            VALUES (UUID(), NEW.ModuleID, 'Installation', 'Setting the site up', 0, 1, LAST_INSERT_ID());
        INSERT INTO Help_Categories (CategoryGUID, ModuleID, Name, Description, ViewOrder, Level, Parent)
            VALUES (UUID(), NEW.ModuleID, 'Administration', 'Running the site', 1, 0, -1);
        INSERT IGNORE INTO ModuleSettings (ModuleID, SettingName, SettingValue) VALUES (NEW.ModuleID, 'CategoryModuleID', NEW.ModuleID);
    END IF;
END //
DELIMITER ;
