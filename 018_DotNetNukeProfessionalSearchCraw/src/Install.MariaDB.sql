-- Search crawler (018) and search results (015): the crawler's URL list, its schedule item with
-- the settings for this site, and the two modules.

CREATE TABLE IF NOT EXISTS SearchCrawler_Url (
  UrlId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Url VARCHAR(500) NOT NULL,
  UrlActive TINYINT(1) NOT NULL DEFAULT 1,
  UrlSitemap VARCHAR(500) NOT NULL DEFAULT '',
  UrlDORVATORRole VARCHAR(100) NOT NULL DEFAULT '',
  UrlDORVATORUser VARCHAR(100) NOT NULL DEFAULT '',
  UrlWinAuthentication TINYINT(1) NOT NULL DEFAULT 0,
  UrlWinDomain VARCHAR(100) NOT NULL DEFAULT '',
  UrlWinUser VARCHAR(100) NOT NULL DEFAULT '',
  UrlWinPassword VARCHAR(500) NOT NULL DEFAULT ''
);

DELIMITER //
CREATE OR REPLACE PROCEDURE SearchCrawler_SelectUrl()
BEGIN
  SELECT * FROM SearchCrawler_Url ORDER BY UrlId;
END //

CREATE OR REPLACE PROCEDURE SearchCrawler_SelectUrlById(IN pUrlId INT)
BEGIN
  SELECT * FROM SearchCrawler_Url WHERE UrlId = pUrlId;
END //

CREATE OR REPLACE PROCEDURE SearchCrawler_AddUrl(IN pUrl VARCHAR(500))
BEGIN
  -- A URL already stored, with or without its trailing slash, is not added again (the crawl's alias).
  INSERT INTO SearchCrawler_Url (Url) SELECT pUrl FROM DUAL
   WHERE NOT EXISTS (SELECT 1 FROM SearchCrawler_Url WHERE TRIM(TRAILING '/' FROM Url) = TRIM(TRAILING '/' FROM pUrl));
END //

CREATE OR REPLACE PROCEDURE SearchCrawler_UpdateUrl(IN pUrlId INT, IN pUrl VARCHAR(500), IN pUrlActive TINYINT(1),
  IN pRole VARCHAR(100), IN pUser VARCHAR(100), IN pWinAuthentication TINYINT(1), IN pWinDomain VARCHAR(100),
  IN pWinUser VARCHAR(100), IN pWinPassword VARCHAR(500), IN pSitemap VARCHAR(500))
BEGIN
  UPDATE SearchCrawler_Url
     SET Url = pUrl, UrlActive = pUrlActive, UrlDORVATORRole = IFNULL(pRole, ''), UrlDORVATORUser = IFNULL(pUser, ''),
         UrlWinAuthentication = pWinAuthentication, UrlWinDomain = IFNULL(pWinDomain, ''), UrlWinUser = IFNULL(pWinUser, ''),
         UrlWinPassword = IFNULL(pWinPassword, ''), UrlSitemap = IFNULL(pSitemap, '')
   WHERE UrlId = pUrlId;
END //

CREATE OR REPLACE PROCEDURE SearchCrawler_DeleteUrl(IN pUrlId INT)
BEGIN
  DELETE FROM SearchCrawler_Url WHERE UrlId = pUrlId;
END //

-- Documents of a Document Library folder and of all its subfolders (tables of part 021).
CREATE OR REPLACE PROCEDURE dl_SelectDocumentByFolderIDAllLevels(IN pFolderId INT)
BEGIN
  WITH RECURSIVE folders (FolderId) AS (
    SELECT FolderId FROM dl_Folder WHERE FolderId = pFolderId
    UNION ALL
    SELECT f.FolderId FROM dl_Folder f JOIN folders p ON f.FolderParentId = p.FolderId)
  SELECT d.* FROM dl_Document d JOIN folders ON d.FolderId = folders.FolderId ORDER BY d.DocumentId;
END //
DELIMITER ;

INSERT INTO Schedule (TypeFullName, FriendlyName, TimeLapse, TimeLapseMeasurement, Enabled)
VALUES ('DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler', 'Search Crawler', 1, 'd', 1);
SET @ScheduleID = LAST_INSERT_ID();
INSERT INTO ScheduleItemSettings (ScheduleID, SettingName, SettingValue) VALUES
  (@ScheduleID, 'IndexPath', 'App_Data/SearchCrawler'),
  (@ScheduleID, 'IndexThreads', '2'),
  (@ScheduleID, 'IndexEncodingMode', 'Q'),
  (@ScheduleID, 'IndexPdfExtension', '.pdf'),
  (@ScheduleID, 'IndexMSExtensions', '.doc,.docx,.xls,.xlsx,.ppt,.pptx,'),
  (@ScheduleID, 'IndexExcludedExtensions', '.zip,.exe'),
  (@ScheduleID, 'IndexBaseDirectories', ''),
  (@ScheduleID, 'IndexBaseDirectoriesRootUrl', ''),
  (@ScheduleID, 'IndexEnableDL', 'True'),
  (@ScheduleID, 'AutoAddAlias', 'True');

CALL RegisterModuleControl('Search Crawler Admin', '', 'DesktopModules/DrameTra/SearchCrawler/SearchSpiderSettings.ascx', 'Search Crawler Admin', 3);
CALL RegisterModuleControl('Search Results', '', 'DesktopModules/DrameTra/SearchCrawler/SearchResults.ascx', 'Search Results', -1);
CALL RegisterModuleControl('Search Results', 'Settings', 'DesktopModules/DrameTra/SearchCrawler/SearchResults.Settings.ascx', 'Search Results Settings', 1);

-- The platform stand-in's scheduler page (host only): schedule items, their runs, "Run Now".
CALL RegisterModuleControl('Scheduler', '', 'DesktopModules/Admin/Scheduler/ViewSchedule.ascx', 'Scheduler', 3);
