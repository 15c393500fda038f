-- Document library (021): tables and stored procedures of the dl_ data layer, MariaDB dialect.

CREATE TABLE IF NOT EXISTS dl_Folder (
  FolderId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FolderParentId INT NULL,
  FolderName NVARCHAR(255) NOT NULL,
  FolderPath NVARCHAR(1024) NOT NULL,
  FolderLevel INT NOT NULL DEFAULT 1,
  FolderOrder INT NOT NULL DEFAULT 0,
  FolderInheritSecurity TINYINT(1) NOT NULL DEFAULT 1,
  FolderDirectViewOnly TINYINT(1) NOT NULL DEFAULT 0,
  FolderDirectKey NVARCHAR(100) NULL,
  PortalId INT NOT NULL
);
CREATE TABLE IF NOT EXISTS dl_FolderDORVATORRoleAssoc (
  FolderId INT NOT NULL, DORVATORRoleName NVARCHAR(100) NOT NULL,
  `View` TINYINT(1) NOT NULL DEFAULT 0, `Add` TINYINT(1) NOT NULL DEFAULT 0, `Edit` TINYINT(1) NOT NULL DEFAULT 0,
  `Delete` TINYINT(1) NOT NULL DEFAULT 0, `Track` TINYINT(1) NOT NULL DEFAULT 0, `Moderate` TINYINT(1) NOT NULL DEFAULT 0,
  `ChangeSecurity` TINYINT(1) NOT NULL DEFAULT 0, `AddDoc` TINYINT(1) NOT NULL DEFAULT 0, `EditDoc` TINYINT(1) NOT NULL DEFAULT 0,
  `TrackDoc` TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS dl_FolderDORVATORUserAssoc (
  FolderId INT NOT NULL, DORVATORUserId INT NOT NULL, DORVATORUserName NVARCHAR(100) NULL,
  `View` TINYINT(1) NOT NULL DEFAULT 0, `Add` TINYINT(1) NOT NULL DEFAULT 0, `Edit` TINYINT(1) NOT NULL DEFAULT 0,
  `Delete` TINYINT(1) NOT NULL DEFAULT 0, `Track` TINYINT(1) NOT NULL DEFAULT 0, `Moderate` TINYINT(1) NOT NULL DEFAULT 0,
  `ChangeSecurity` TINYINT(1) NOT NULL DEFAULT 0, `AddDoc` TINYINT(1) NOT NULL DEFAULT 0, `EditDoc` TINYINT(1) NOT NULL DEFAULT 0,
  `TrackDoc` TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS dl_FolderTrack (FolderId INT NOT NULL, DORVATORUserId INT NOT NULL, PRIMARY KEY (FolderId, DORVATORUserId));
CREATE TABLE IF NOT EXISTS dl_FolderStats (
  FolderStatsId INT NOT NULL AUTO_INCREMENT PRIMARY KEY, FolderId INT NOT NULL, TabModuleId INT NOT NULL,
  DORVATORUserId INT NULL, DORVATORUserFullName NVARCHAR(200) NULL, FolderStatsTimestamp DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS dl_Category (
  CategoryId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CategoryParentId INT NULL,
  CategoryName NVARCHAR(255) NOT NULL,
  CategoryLevel INT NOT NULL DEFAULT 1,
  CategoryOrder INT NOT NULL DEFAULT 0,
  CategoryInheritSecurity TINYINT(1) NOT NULL DEFAULT 1,
  CategoryDirectViewOnly TINYINT(1) NOT NULL DEFAULT 0,
  CategoryDirectKey NVARCHAR(100) NULL,
  PortalId INT NOT NULL
);
CREATE TABLE IF NOT EXISTS dl_CategoryDORVATORRoleAssoc (
  CategoryId INT NOT NULL, DORVATORRoleName NVARCHAR(100) NOT NULL,
  `View` TINYINT(1) NOT NULL DEFAULT 0, `Add` TINYINT(1) NOT NULL DEFAULT 0, `Edit` TINYINT(1) NOT NULL DEFAULT 0,
  `Delete` TINYINT(1) NOT NULL DEFAULT 0, `Moderate` TINYINT(1) NOT NULL DEFAULT 0, `ChangeSecurity` TINYINT(1) NOT NULL DEFAULT 0
);
CREATE TABLE IF NOT EXISTS dl_CategoryStats (
  CategoryStatsId INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CategoryId INT NOT NULL, TabModuleId INT NOT NULL,
  DORVATORUserId INT NULL, DORVATORUserFullName NVARCHAR(200) NULL, CategoryStatsTimestamp DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS dl_Document (
  DocumentId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  FolderId INT NOT NULL,
  DocumentName NVARCHAR(255) NOT NULL,
  DocumentNameInternal NVARCHAR(300) NOT NULL,
  DocumentDescription LONGTEXT NULL,
  DocumentSize BIGINT NOT NULL DEFAULT 0,
  DocumentDate_Uploaded DATETIME NULL, DORVATORUserId_Uploaded INT NULL, DORVATORUserName_Uploaded NVARCHAR(100) NULL, DORVATORUserFullName_Uploaded NVARCHAR(200) NULL,
  DocumentDate_Modified DATETIME NULL, DORVATORUserId_Modified INT NULL, DORVATORUserName_Modified NVARCHAR(100) NULL, DORVATORUserFullName_Modified NVARCHAR(200) NULL,
  DocumentDate_Expiration DATETIME NULL
);
CREATE TABLE IF NOT EXISTS dl_DocumentCategoryAssoc (DocumentId INT NOT NULL, CategoryId INT NOT NULL, PRIMARY KEY (DocumentId, CategoryId));
CREATE TABLE IF NOT EXISTS dl_DocumentDORVATORUserAssoc (DocumentId INT NOT NULL, DORVATORUserId INT NOT NULL, PRIMARY KEY (DocumentId, DORVATORUserId));
CREATE TABLE IF NOT EXISTS dl_DocumentModerate (
  DocumentModerateId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentId INT NULL,
  FolderId INT NOT NULL,
  DocumentName NVARCHAR(255) NOT NULL,
  DocumentNameInternal NVARCHAR(300) NOT NULL,
  DocumentDescription LONGTEXT NULL,
  DocumentSize BIGINT NOT NULL DEFAULT 0,
  DocumentModerateStatus INT NOT NULL DEFAULT 1,
  DocumentDate_Uploaded DATETIME NULL, DORVATORUserId_Uploaded INT NULL, DORVATORUserName_Uploaded NVARCHAR(100) NULL, DORVATORUserFullName_Uploaded NVARCHAR(200) NULL,
  DocumentDate_Modified DATETIME NULL, DORVATORUserId_Modified INT NULL, DORVATORUserName_Modified NVARCHAR(100) NULL, DORVATORUserFullName_Modified NVARCHAR(200) NULL,
  DocumentDate_Expiration DATETIME NULL
);
CREATE TABLE IF NOT EXISTS dl_DocumentModerateCategoryAssoc (DocumentModerateId INT NOT NULL, CategoryId INT NOT NULL, PRIMARY KEY (DocumentModerateId, CategoryId));
CREATE TABLE IF NOT EXISTS dl_DocumentStats (
  DocumentStatsId INT NOT NULL AUTO_INCREMENT PRIMARY KEY, DocumentId INT NOT NULL, TabModuleId INT NOT NULL,
  DORVATORUserId INT NULL, DORVATORUserFullName NVARCHAR(200) NULL, DocumentStatsTimestamp DATETIME NOT NULL
);
CREATE TABLE IF NOT EXISTS dl_DocumentTrack (DocumentId INT NOT NULL, DORVATORUserId INT NOT NULL, PRIMARY KEY (DocumentId, DORVATORUserId));
CREATE TABLE IF NOT EXISTS dl_DocumentVersion (
  DocumentVersionId INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DocumentId INT NOT NULL,
  DocumentName NVARCHAR(255) NOT NULL,
  DocumentNameInternal NVARCHAR(300) NOT NULL,
  DocumentDescription LONGTEXT NULL,
  DocumentSize BIGINT NOT NULL DEFAULT 0,
  DocumentDate_Uploaded DATETIME NULL, DORVATORUserId_Uploaded INT NULL, DORVATORUserName_Uploaded NVARCHAR(100) NULL, DORVATORUserFullName_Uploaded NVARCHAR(200) NULL,
  DocumentDate_Modified DATETIME NULL, DORVATORUserId_Modified INT NULL, DORVATORUserName_Modified NVARCHAR(100) NULL, DORVATORUserFullName_Modified NVARCHAR(200) NULL,
  DocumentDate_Expiration DATETIME NULL
);

DELIMITER //

-- ---------------------------------------------------------------- helpers

DROP FUNCTION IF EXISTS dl_FolderIsBelow //
CREATE FUNCTION dl_FolderIsBelow(pFolderId INT, pAncestorId INT) RETURNS TINYINT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pFolderId;
  WHILE vId IS NOT NULL DO
    IF vId = pAncestorId THEN RETURN 1; END IF;
    SET vId = (SELECT FolderParentId FROM dl_Folder WHERE FolderId = vId);
  END WHILE;
  RETURN 0;
END //

DROP FUNCTION IF EXISTS dl_CategoryIsBelow //
CREATE FUNCTION dl_CategoryIsBelow(pCategoryId INT, pAncestorId INT) RETURNS TINYINT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pCategoryId;
  WHILE vId IS NOT NULL DO
    IF vId = pAncestorId THEN RETURN 1; END IF;
    SET vId = (SELECT CategoryParentId FROM dl_Category WHERE CategoryId = vId);
  END WHILE;
  RETURN 0;
END //

DROP FUNCTION IF EXISTS dl_FolderHierarchy //
CREATE FUNCTION dl_FolderHierarchy(pFolderId INT) RETURNS TEXT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pFolderId;
  DECLARE vName TEXT;
  DECLARE vResult TEXT DEFAULT NULL;
  WHILE vId IS NOT NULL DO
    SET vName = NULL;
    SELECT FolderName, FolderParentId INTO vName, vId FROM dl_Folder WHERE FolderId = vId;
    IF vName IS NULL THEN SET vId = NULL; ELSE SET vResult = IF(vResult IS NULL, vName, CONCAT(vName, ' / ', vResult)); END IF;
  END WHILE;
  RETURN vResult;
END //

DROP FUNCTION IF EXISTS dl_CategoryHierarchy //
CREATE FUNCTION dl_CategoryHierarchy(pCategoryId INT) RETURNS TEXT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pCategoryId;
  DECLARE vName TEXT;
  DECLARE vResult TEXT DEFAULT NULL;
  WHILE vId IS NOT NULL DO
    SET vName = NULL;
    SELECT CategoryName, CategoryParentId INTO vName, vId FROM dl_Category WHERE CategoryId = vId;
    IF vName IS NULL THEN SET vId = NULL; ELSE SET vResult = IF(vResult IS NULL, vName, CONCAT(vName, ' / ', vResult)); END IF;
  END WHILE;
  RETURN vResult;
END //

-- The folder whose rights apply: the folder itself, or the nearest parent that does not inherit.
DROP FUNCTION IF EXISTS dl_FolderSecurityOwner //
CREATE FUNCTION dl_FolderSecurityOwner(pFolderId INT) RETURNS INT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pFolderId;
  DECLARE vParent INT;
  DECLARE vInherit TINYINT;
  LOOP
    SET vParent = NULL; SET vInherit = 0;
    SELECT FolderParentId, FolderInheritSecurity INTO vParent, vInherit FROM dl_Folder WHERE FolderId = vId;
    IF vInherit = 0 OR vParent IS NULL THEN RETURN vId; END IF;
    SET vId = vParent;
  END LOOP;
END //

DROP FUNCTION IF EXISTS dl_CategorySecurityOwner //
CREATE FUNCTION dl_CategorySecurityOwner(pCategoryId INT) RETURNS INT READS SQL DATA
BEGIN
  DECLARE vId INT DEFAULT pCategoryId;
  DECLARE vParent INT;
  DECLARE vInherit TINYINT;
  LOOP
    SET vParent = NULL; SET vInherit = 0;
    SELECT CategoryParentId, CategoryInheritSecurity INTO vParent, vInherit FROM dl_Category WHERE CategoryId = vId;
    IF vInherit = 0 OR vParent IS NULL THEN RETURN vId; END IF;
    SET vId = vParent;
  END LOOP;
END //

-- Runs a select held in the temporary table dl_tmp with the caller's order and one page.
DROP PROCEDURE IF EXISTS dl_PageTemp //
CREATE PROCEDURE dl_PageTemp(pSort TEXT, pDefaultSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  DECLARE vOffset BIGINT DEFAULT (GREATEST(pPageNumber, 1) - 1) * CAST(pPageSize AS SIGNED);
  SET @dl_sql = CONCAT('SELECT * FROM dl_tmp ORDER BY ', IF(pSort IS NULL OR TRIM(pSort) = '', pDefaultSort, pSort), ' LIMIT ?, ?');
  PREPARE dl_stmt FROM @dl_sql;
  EXECUTE dl_stmt USING vOffset, pPageSize;
  DEALLOCATE PREPARE dl_stmt;
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
END //

-- ---------------------------------------------------------------- folders

DROP PROCEDURE IF EXISTS dl_SelectFolder //
CREATE PROCEDURE dl_SelectFolder(pFolderId INT, pUserId INT)
BEGIN
  SELECT f.*, EXISTS(SELECT 1 FROM dl_FolderTrack t WHERE t.FolderId = f.FolderId AND t.DORVATORUserId = pUserId) AS FolderTrackOn
  FROM dl_Folder f WHERE f.FolderId = pFolderId;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderByFolderName //
CREATE PROCEDURE dl_SelectFolderByFolderName(pFolderParentId INT, pFolderName NVARCHAR(255))
BEGIN
  SELECT * FROM dl_Folder WHERE FolderParentId <=> pFolderParentId AND FolderName = pFolderName;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderRoot //
CREATE PROCEDURE dl_SelectFolderRoot(pPortalId INT)
BEGIN
  SELECT * FROM dl_Folder WHERE PortalId = pPortalId AND FolderParentId IS NULL ORDER BY FolderId LIMIT 1;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderAll //
CREATE PROCEDURE dl_SelectFolderAll(pWithLevel TINYINT, pPortalId INT)
BEGIN
  SELECT FolderId, FolderParentId, FolderName,
         FolderPath, FolderLevel, FolderInheritSecurity, FolderDirectViewOnly, FolderDirectKey, PortalId
  FROM dl_Folder WHERE PortalId = pPortalId ORDER BY FolderOrder, FolderId;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderChildrenAll //
CREATE PROCEDURE dl_SelectFolderChildrenAll(pFolderId INT, pPortalId INT)
BEGIN
  SELECT * FROM dl_Folder WHERE PortalId = pPortalId AND FolderId <> pFolderId AND dl_FolderIsBelow(FolderId, pFolderId) = 1 ORDER BY FolderOrder;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderAndChildrenAll //
CREATE PROCEDURE dl_SelectFolderAndChildrenAll(pWithLevel TINYINT, pFolderId INT, pPortalId INT)
BEGIN
  SELECT FolderId, FolderParentId, FolderName,
         FolderPath, FolderLevel, FolderInheritSecurity, FolderDirectViewOnly, FolderDirectKey, PortalId
  FROM dl_Folder WHERE PortalId = pPortalId AND dl_FolderIsBelow(FolderId, pFolderId) = 1 ORDER BY FolderOrder;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderChildren1Level //
CREATE PROCEDURE dl_SelectFolderChildren1Level(pFolderId INT)
BEGIN
  SELECT * FROM dl_Folder WHERE FolderParentId = pFolderId ORDER BY FolderName;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderParents //
CREATE PROCEDURE dl_SelectFolderParents(pFolderId INT, pPortalId INT)
BEGIN
  SELECT * FROM dl_Folder WHERE PortalId = pPortalId AND dl_FolderIsBelow(pFolderId, FolderId) = 1 ORDER BY FolderLevel;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderByDirectKey //
CREATE PROCEDURE dl_SelectFolderByDirectKey(pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  SELECT * FROM dl_Folder WHERE PortalId = pPortalId AND FolderDirectKey = pDirectKey;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderModerate //
CREATE PROCEDURE dl_SelectFolderModerate(pFolderId INT, pPortalId INT)
BEGIN
  DECLARE vOwner INT DEFAULT dl_FolderSecurityOwner(pFolderId);
  SELECT (EXISTS(SELECT 1 FROM dl_FolderDORVATORRoleAssoc WHERE FolderId = vOwner AND `Moderate` = 1)
       OR EXISTS(SELECT 1 FROM dl_FolderDORVATORUserAssoc WHERE FolderId = vOwner AND `Moderate` = 1)) AS IsModerated;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderModerateAll //
CREATE PROCEDURE dl_SelectFolderModerateAll(pRoleName NVARCHAR(4000), pUserId INT, pPortalId INT)
BEGIN
  SELECT (EXISTS(SELECT 1 FROM dl_FolderDORVATORRoleAssoc a JOIN dl_Folder f ON f.FolderId = a.FolderId
                 WHERE f.PortalId = pPortalId AND a.`Moderate` = 1 AND FIND_IN_SET(a.DORVATORRoleName, REPLACE(pRoleName, '|', ',')) > 0)
       OR EXISTS(SELECT 1 FROM dl_FolderDORVATORUserAssoc a JOIN dl_Folder f ON f.FolderId = a.FolderId
                 WHERE f.PortalId = pPortalId AND a.`Moderate` = 1 AND a.DORVATORUserId = pUserId)) AS IsModerator;
END //

DROP PROCEDURE IF EXISTS dl_InsertFolder //
CREATE PROCEDURE dl_InsertFolder(pParentId INT, pName NVARCHAR(255), pPath NVARCHAR(1024), pInheritSecurity TINYINT, pDirectViewOnly TINYINT, pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  INSERT INTO dl_Folder (FolderParentId, FolderName, FolderPath, FolderInheritSecurity, FolderDirectViewOnly, FolderDirectKey, PortalId)
  VALUES (IF(pParentId = -1, NULL, pParentId), pName, pPath, IF(pParentId = -1 OR pParentId IS NULL, 0, pInheritSecurity), pDirectViewOnly, pDirectKey, pPortalId);
  SELECT LAST_INSERT_ID();
END //

DROP PROCEDURE IF EXISTS dl_UpdateFolder //
CREATE PROCEDURE dl_UpdateFolder(pFolderId INT, pParentId INT, pName NVARCHAR(255), pPath NVARCHAR(1024), pInheritSecurity TINYINT, pDirectViewOnly TINYINT, pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  UPDATE dl_Folder SET FolderParentId = IF(pParentId = -1, NULL, pParentId), FolderName = pName, FolderPath = pPath,
         FolderInheritSecurity = pInheritSecurity, FolderDirectViewOnly = pDirectViewOnly, FolderDirectKey = pDirectKey
  WHERE FolderId = pFolderId AND PortalId = pPortalId;
  CALL dl_FolderRebuild(pPortalId);
END //

DROP PROCEDURE IF EXISTS dl_DeleteFolder //
CREATE PROCEDURE dl_DeleteFolder(pFolderId INT, pPortalId INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_delfolders;
  CREATE TEMPORARY TABLE dl_delfolders AS SELECT FolderId FROM dl_Folder WHERE PortalId = pPortalId AND dl_FolderIsBelow(FolderId, pFolderId) = 1;
  DELETE FROM dl_DocumentCategoryAssoc WHERE DocumentId IN (SELECT DocumentId FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_delfolders));
  DELETE FROM dl_DocumentTrack WHERE DocumentId IN (SELECT DocumentId FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_delfolders));
  DELETE FROM dl_DocumentVersion WHERE DocumentId IN (SELECT DocumentId FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_delfolders));
  DELETE FROM dl_DocumentStats WHERE DocumentId IN (SELECT DocumentId FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_delfolders));
  DELETE FROM dl_Document WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_DocumentModerate WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_FolderDORVATORRoleAssoc WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_FolderDORVATORUserAssoc WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_FolderTrack WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_FolderStats WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DELETE FROM dl_Folder WHERE FolderId IN (SELECT FolderId FROM dl_delfolders);
  DROP TEMPORARY TABLE IF EXISTS dl_delfolders;
END //

DROP PROCEDURE IF EXISTS dl_DeleteFolderAll //
CREATE PROCEDURE dl_DeleteFolderAll(pPortalId INT)
BEGIN
  DECLARE vRoot INT;
  SELECT FolderId INTO vRoot FROM dl_Folder WHERE PortalId = pPortalId AND FolderParentId IS NULL ORDER BY FolderId LIMIT 1;
  WHILE vRoot IS NOT NULL DO
    CALL dl_DeleteFolder(vRoot, pPortalId);
    SET vRoot = NULL;
    SELECT FolderId INTO vRoot FROM dl_Folder WHERE PortalId = pPortalId AND FolderParentId IS NULL ORDER BY FolderId LIMIT 1;
  END WHILE;
END //

-- Recomputes each folder's level and its place in tree order (parents before children, by name).
DROP PROCEDURE IF EXISTS dl_FolderRebuild //
CREATE PROCEDURE dl_FolderRebuild(pPortalId INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tree;
  CREATE TEMPORARY TABLE dl_tree AS
    WITH RECURSIVE t (FolderId, Lvl, SortPath) AS (
      SELECT FolderId, 1, CAST(LPAD(FolderId, 10, '0') AS CHAR(4000)) FROM dl_Folder WHERE PortalId = pPortalId AND FolderParentId IS NULL
      UNION ALL
      SELECT f.FolderId, t.Lvl + 1, CONCAT(t.SortPath, '/', LOWER(f.FolderName), '#', LPAD(f.FolderId, 10, '0'))
      FROM dl_Folder f JOIN t ON f.FolderParentId = t.FolderId)
    SELECT FolderId, Lvl, ROW_NUMBER() OVER (ORDER BY SortPath) AS Ord FROM t;
  UPDATE dl_Folder f JOIN dl_tree t ON t.FolderId = f.FolderId SET f.FolderLevel = t.Lvl, f.FolderOrder = t.Ord;
  DROP TEMPORARY TABLE IF EXISTS dl_tree;
END //

DROP PROCEDURE IF EXISTS dl_InsertFolderStats //
CREATE PROCEDURE dl_InsertFolderStats(pFolderId INT, pTabModuleId INT, pUserId INT, pUserFullName NVARCHAR(200))
BEGIN
  INSERT INTO dl_FolderStats (FolderId, TabModuleId, DORVATORUserId, DORVATORUserFullName, FolderStatsTimestamp) VALUES (pFolderId, pTabModuleId, pUserId, pUserFullName, NOW());
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderDORVATORRoleAssocByFolderId //
CREATE PROCEDURE dl_SelectFolderDORVATORRoleAssocByFolderId(pFolderId INT)
BEGIN
  SELECT * FROM dl_FolderDORVATORRoleAssoc WHERE FolderId = dl_FolderSecurityOwner(pFolderId);
END //

-- Security info: 'Role',V,A,E,D,T,M,CS,AD,ED,TD|'Role2',... (flags 0/1); empty means no rows.
DROP PROCEDURE IF EXISTS dl_UpdateFolderDORVATORRoleAssoc //
CREATE PROCEDURE dl_UpdateFolderDORVATORRoleAssoc(pFolderId INT, pSecurityInfo TEXT)
BEGIN
  DECLARE vRest TEXT DEFAULT pSecurityInfo;
  DECLARE vItem TEXT;
  DECLARE vName TEXT;
  DECLARE vFlags TEXT;
  DELETE FROM dl_FolderDORVATORRoleAssoc WHERE FolderId = pFolderId;
  WHILE vRest IS NOT NULL AND vRest <> '' DO
    SET vItem = SUBSTRING_INDEX(vRest, '|', 1);
    SET vRest = IF(LOCATE('|', vRest) > 0, SUBSTRING(vRest, LOCATE('|', vRest) + 1), '');
    SET vName = REPLACE(SUBSTRING(vItem, 2, LENGTH(SUBSTRING_INDEX(vItem, ',', 1)) - 2), '''''', '''');
    SET vFlags = SUBSTRING(vItem, LENGTH(SUBSTRING_INDEX(vItem, ',', 1)) + 2);
    INSERT INTO dl_FolderDORVATORRoleAssoc (FolderId, DORVATORRoleName, `View`, `Add`, `Edit`, `Delete`, `Track`, `Moderate`, `ChangeSecurity`, `AddDoc`, `EditDoc`, `TrackDoc`)
    VALUES (pFolderId, vName, SUBSTRING_INDEX(vFlags, ',', 1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 2), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 3), ',', -1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 4), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 5), ',', -1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 6), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 7), ',', -1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 8), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 9), ',', -1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 10), ',', -1) = '1');
  END WHILE;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderDORVATORUserAssocByFolderId //
CREATE PROCEDURE dl_SelectFolderDORVATORUserAssocByFolderId(pFolderId INT, pInheritSecurity TINYINT)
BEGIN
  SELECT * FROM dl_FolderDORVATORUserAssoc WHERE FolderId = IF(pInheritSecurity = 0, pFolderId, dl_FolderSecurityOwner(pFolderId));
END //

DROP PROCEDURE IF EXISTS dl_InsertFolderDORVATORUserAssoc //
CREATE PROCEDURE dl_InsertFolderDORVATORUserAssoc(pFolderId INT, pUserId INT, pUserName NVARCHAR(100))
BEGIN
  INSERT INTO dl_FolderDORVATORUserAssoc (FolderId, DORVATORUserId, DORVATORUserName) VALUES (pFolderId, pUserId, pUserName);
END //

DROP PROCEDURE IF EXISTS dl_DeleteFolderDORVATORUserAssoc //
CREATE PROCEDURE dl_DeleteFolderDORVATORUserAssoc(pFolderId INT, pUserId INT)
BEGIN
  DELETE FROM dl_FolderDORVATORUserAssoc WHERE FolderId = pFolderId AND DORVATORUserId = pUserId;
END //

-- Security info: UserId,V,A,E,D,T,M,CS,AD,ED,TD|... (flags 0/1) for users already linked to the folder.
DROP PROCEDURE IF EXISTS dl_UpdateFolderDORVATORUserAssoc //
CREATE PROCEDURE dl_UpdateFolderDORVATORUserAssoc(pFolderId INT, pSecurityInfo TEXT)
BEGIN
  DECLARE vRest TEXT DEFAULT pSecurityInfo;
  DECLARE vItem TEXT;
  WHILE vRest IS NOT NULL AND vRest <> '' DO
    SET vItem = SUBSTRING_INDEX(vRest, '|', 1);
    SET vRest = IF(LOCATE('|', vRest) > 0, SUBSTRING(vRest, LOCATE('|', vRest) + 1), '');
    UPDATE dl_FolderDORVATORUserAssoc SET
      `View` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 2), ',', -1) = '1', `Add` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 3), ',', -1) = '1',
      `Edit` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 4), ',', -1) = '1', `Delete` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 5), ',', -1) = '1',
      `Track` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 6), ',', -1) = '1', `Moderate` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 7), ',', -1) = '1',
      `ChangeSecurity` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 8), ',', -1) = '1', `AddDoc` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 9), ',', -1) = '1',
      `EditDoc` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 10), ',', -1) = '1', `TrackDoc` = SUBSTRING_INDEX(SUBSTRING_INDEX(vItem, ',', 11), ',', -1) = '1'
    WHERE FolderId = pFolderId AND DORVATORUserId = CAST(SUBSTRING_INDEX(vItem, ',', 1) AS SIGNED);
  END WHILE;
END //

DROP PROCEDURE IF EXISTS dl_InsertFolderTrack //
CREATE PROCEDURE dl_InsertFolderTrack(pFolderId INT, pUserId INT)
BEGIN
  INSERT IGNORE INTO dl_FolderTrack (FolderId, DORVATORUserId) VALUES (pFolderId, pUserId);
END //

DROP PROCEDURE IF EXISTS dl_DeleteFolderTrack //
CREATE PROCEDURE dl_DeleteFolderTrack(pFolderId INT, pUserId INT)
BEGIN
  DELETE FROM dl_FolderTrack WHERE FolderId = pFolderId AND DORVATORUserId = pUserId;
END //

-- ---------------------------------------------------------------- categories

DROP PROCEDURE IF EXISTS dl_SelectCategory //
CREATE PROCEDURE dl_SelectCategory(pCategoryId INT)
BEGIN
  SELECT * FROM dl_Category WHERE CategoryId = pCategoryId;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryByCategoryName //
CREATE PROCEDURE dl_SelectCategoryByCategoryName(pParentId INT, pName NVARCHAR(255))
BEGIN
  SELECT * FROM dl_Category WHERE CategoryParentId <=> IF(pParentId = -1, NULL, pParentId) AND CategoryName = pName;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryAll //
CREATE PROCEDURE dl_SelectCategoryAll(pWithLevel TINYINT, pPortalId INT)
BEGIN
  SELECT CategoryId, CategoryParentId, CategoryName,
         CategoryLevel, CategoryInheritSecurity, CategoryDirectViewOnly, CategoryDirectKey, PortalId
  FROM dl_Category WHERE PortalId = pPortalId ORDER BY CategoryOrder, CategoryId;
END //

DROP PROCEDURE IF EXISTS dl_SelectcategoryChildrenAll //
CREATE PROCEDURE dl_SelectcategoryChildrenAll(pCategoryId INT, pPortalId INT)
BEGIN
  SELECT * FROM dl_Category WHERE PortalId = pPortalId AND CategoryId <> pCategoryId AND dl_CategoryIsBelow(CategoryId, pCategoryId) = 1 ORDER BY CategoryOrder;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryAndChildrenAll //
CREATE PROCEDURE dl_SelectCategoryAndChildrenAll(pWithLevel TINYINT, pCategoryId INT, pPortalId INT)
BEGIN
  SELECT CategoryId, CategoryParentId, CategoryName,
         CategoryLevel, CategoryInheritSecurity, CategoryDirectViewOnly, CategoryDirectKey, PortalId
  FROM dl_Category WHERE PortalId = pPortalId AND dl_CategoryIsBelow(CategoryId, pCategoryId) = 1 ORDER BY CategoryOrder;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryChildren1Level //
CREATE PROCEDURE dl_SelectCategoryChildren1Level(pCategoryId INT)
BEGIN
  SELECT * FROM dl_Category WHERE CategoryParentId = pCategoryId ORDER BY CategoryName;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryByDocumentId //
CREATE PROCEDURE dl_SelectCategoryByDocumentId(pDocumentId INT)
BEGIN
  SELECT c.* FROM dl_Category c JOIN dl_DocumentCategoryAssoc a ON a.CategoryId = c.CategoryId WHERE a.DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryByDocumentModerateId //
CREATE PROCEDURE dl_SelectCategoryByDocumentModerateId(pDocumentModerateId INT)
BEGIN
  SELECT c.* FROM dl_Category c JOIN dl_DocumentModerateCategoryAssoc a ON a.CategoryId = c.CategoryId WHERE a.DocumentModerateId = pDocumentModerateId;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryByDirectKey //
CREATE PROCEDURE dl_SelectCategoryByDirectKey(pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  SELECT * FROM dl_Category WHERE PortalId = pPortalId AND CategoryDirectKey = pDirectKey;
END //

DROP PROCEDURE IF EXISTS dl_InsertCategory //
CREATE PROCEDURE dl_InsertCategory(pParentId INT, pName NVARCHAR(255), pInheritSecurity TINYINT, pDirectViewOnly TINYINT, pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  INSERT INTO dl_Category (CategoryParentId, CategoryName, CategoryInheritSecurity, CategoryDirectViewOnly, CategoryDirectKey, PortalId)
  VALUES (IF(pParentId = -1, NULL, pParentId), pName, IF(pParentId = -1 OR pParentId IS NULL, 0, pInheritSecurity), pDirectViewOnly, pDirectKey, pPortalId);
  SELECT LAST_INSERT_ID();
END //

DROP PROCEDURE IF EXISTS dl_UpdateCategory //
CREATE PROCEDURE dl_UpdateCategory(pCategoryId INT, pParentId INT, pName NVARCHAR(255), pInheritSecurity TINYINT, pDirectViewOnly TINYINT, pDirectKey NVARCHAR(100), pPortalId INT)
BEGIN
  UPDATE dl_Category SET CategoryParentId = IF(pParentId = -1, NULL, pParentId), CategoryName = pName,
         CategoryInheritSecurity = pInheritSecurity, CategoryDirectViewOnly = pDirectViewOnly, CategoryDirectKey = pDirectKey
  WHERE CategoryId = pCategoryId AND PortalId = pPortalId;
  CALL dl_CategoryRebuild(pPortalId);
END //

DROP PROCEDURE IF EXISTS dl_DeleteCategory //
CREATE PROCEDURE dl_DeleteCategory(pCategoryId INT, pPortalId INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_delcats;
  CREATE TEMPORARY TABLE dl_delcats AS SELECT CategoryId FROM dl_Category WHERE PortalId = pPortalId AND dl_CategoryIsBelow(CategoryId, pCategoryId) = 1;
  DELETE FROM dl_DocumentCategoryAssoc WHERE CategoryId IN (SELECT CategoryId FROM dl_delcats);
  DELETE FROM dl_DocumentModerateCategoryAssoc WHERE CategoryId IN (SELECT CategoryId FROM dl_delcats);
  DELETE FROM dl_CategoryDORVATORRoleAssoc WHERE CategoryId IN (SELECT CategoryId FROM dl_delcats);
  DELETE FROM dl_CategoryStats WHERE CategoryId IN (SELECT CategoryId FROM dl_delcats);
  DELETE FROM dl_Category WHERE CategoryId IN (SELECT CategoryId FROM dl_delcats);
  DROP TEMPORARY TABLE IF EXISTS dl_delcats;
  CALL dl_CategoryRebuild(pPortalId);
END //

DROP PROCEDURE IF EXISTS dl_CategoryRebuild //
CREATE PROCEDURE dl_CategoryRebuild(pPortalId INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tree;
  CREATE TEMPORARY TABLE dl_tree AS
    WITH RECURSIVE t (CategoryId, Lvl, SortPath) AS (
      SELECT CategoryId, 1, CAST(CONCAT(LOWER(CategoryName), '#', LPAD(CategoryId, 10, '0')) AS CHAR(4000)) FROM dl_Category WHERE PortalId = pPortalId AND CategoryParentId IS NULL
      UNION ALL
      SELECT c.CategoryId, t.Lvl + 1, CONCAT(t.SortPath, '/', LOWER(c.CategoryName), '#', LPAD(c.CategoryId, 10, '0'))
      FROM dl_Category c JOIN t ON c.CategoryParentId = t.CategoryId)
    SELECT CategoryId, Lvl, ROW_NUMBER() OVER (ORDER BY SortPath) AS Ord FROM t;
  UPDATE dl_Category c JOIN dl_tree t ON t.CategoryId = c.CategoryId SET c.CategoryLevel = t.Lvl, c.CategoryOrder = t.Ord;
  DROP TEMPORARY TABLE IF EXISTS dl_tree;
END //

DROP PROCEDURE IF EXISTS dl_InsertCategoryStats //
CREATE PROCEDURE dl_InsertCategoryStats(pCategoryId INT, pTabModuleId INT, pUserId INT, pUserFullName NVARCHAR(200))
BEGIN
  INSERT INTO dl_CategoryStats (CategoryId, TabModuleId, DORVATORUserId, DORVATORUserFullName, CategoryStatsTimestamp) VALUES (pCategoryId, pTabModuleId, pUserId, pUserFullName, NOW());
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryDORVATORRoleAssocByCategoryId //
CREATE PROCEDURE dl_SelectCategoryDORVATORRoleAssocByCategoryId(pCategoryId INT)
BEGIN
  SELECT * FROM dl_CategoryDORVATORRoleAssoc WHERE CategoryId = dl_CategorySecurityOwner(pCategoryId);
END //

-- Security info: 'Role',V,A,E,D,CS|'Role2',... (flags 0/1); empty means no rows.
DROP PROCEDURE IF EXISTS dl_UpdateCategoryDORVATORRoleAssoc //
CREATE PROCEDURE dl_UpdateCategoryDORVATORRoleAssoc(pCategoryId INT, pSecurityInfo TEXT)
BEGIN
  DECLARE vRest TEXT DEFAULT pSecurityInfo;
  DECLARE vItem TEXT;
  DECLARE vName TEXT;
  DECLARE vFlags TEXT;
  DELETE FROM dl_CategoryDORVATORRoleAssoc WHERE CategoryId = pCategoryId;
  WHILE vRest IS NOT NULL AND vRest <> '' DO
    SET vItem = SUBSTRING_INDEX(vRest, '|', 1);
    SET vRest = IF(LOCATE('|', vRest) > 0, SUBSTRING(vRest, LOCATE('|', vRest) + 1), '');
    SET vName = REPLACE(SUBSTRING(vItem, 2, LENGTH(SUBSTRING_INDEX(vItem, ',', 1)) - 2), '''''', '''');
    SET vFlags = SUBSTRING(vItem, LENGTH(SUBSTRING_INDEX(vItem, ',', 1)) + 2);
    INSERT INTO dl_CategoryDORVATORRoleAssoc (CategoryId, DORVATORRoleName, `View`, `Add`, `Edit`, `Delete`, `ChangeSecurity`)
    VALUES (pCategoryId, vName, SUBSTRING_INDEX(vFlags, ',', 1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 2), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 3), ',', -1) = '1', SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 4), ',', -1) = '1',
            SUBSTRING_INDEX(SUBSTRING_INDEX(vFlags, ',', 5), ',', -1) = '1');
  END WHILE;
END //

-- ---------------------------------------------------------------- documents

-- Documents of a folder or a category (with its descendants in flat view); expired ones only for editors.
DROP PROCEDURE IF EXISTS dl_DocumentsOf //
CREATE PROCEDURE dl_DocumentsOf(pId INT, pIsFolder TINYINT, pIsFlatView TINYINT, pIsEditable TINYINT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_docs;
  CREATE TEMPORARY TABLE dl_docs AS
    SELECT d.DocumentId FROM dl_Document d
    WHERE (pIsEditable = 1 OR d.DocumentDate_Expiration IS NULL OR d.DocumentDate_Expiration > NOW())
      AND ((pIsFolder = 1 AND (d.FolderId = pId OR (pIsFlatView = 1 AND dl_FolderIsBelow(d.FolderId, pId) = 1)))
        OR (pIsFolder = 0 AND EXISTS(SELECT 1 FROM dl_DocumentCategoryAssoc a WHERE a.DocumentId = d.DocumentId
                                     AND (a.CategoryId = pId OR (pIsFlatView = 1 AND dl_CategoryIsBelow(a.CategoryId, pId) = 1)))));
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentCount //
CREATE PROCEDURE dl_SelectDocumentCount(pId INT, pIsFolder TINYINT, pIsFlatView TINYINT, pIsEditable TINYINT)
BEGIN
  CALL dl_DocumentsOf(pId, pIsFolder, pIsFlatView, pIsEditable);
  SELECT COUNT(*) FROM dl_docs;
  DROP TEMPORARY TABLE IF EXISTS dl_docs;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentPaging //
CREATE PROCEDURE dl_selectDocumentPaging(pId INT, pSort TEXT, pPageNumber INT, pPageSize INT, pIsFolder TINYINT, pIsFlatView TINYINT, pUserId INT, pIsEditable TINYINT)
BEGIN
  CALL dl_DocumentsOf(pId, pIsFolder, pIsFlatView, pIsEditable);
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT d.*, DATE_FORMAT(d.DocumentDate_Uploaded, '%Y-%m-%d %H:%i') AS DocumentDate_UploadedFormatted,
           DATE_FORMAT(d.DocumentDate_Modified, '%Y-%m-%d %H:%i') AS DocumentDate_ModifiedFormatted,
           EXISTS(SELECT 1 FROM dl_DocumentTrack t WHERE t.DocumentId = d.DocumentId AND t.DORVATORUserId = pUserId) AS DocumentTrackOn,
           EXISTS(SELECT 1 FROM dl_DocumentVersion v WHERE v.DocumentId = d.DocumentId) AS DocumentVersionsExist
    FROM dl_Document d JOIN dl_docs x ON x.DocumentId = d.DocumentId;
  DROP TEMPORARY TABLE IF EXISTS dl_docs;
  CALL dl_PageTemp(pSort, 'DocumentName ASC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_SelectDocument //
CREATE PROCEDURE dl_SelectDocument(pDocumentId INT, pUserId INT)
BEGIN
  SELECT d.*, DATE_FORMAT(d.DocumentDate_Uploaded, '%Y-%m-%d %H:%i') AS DocumentDate_UploadedFormatted,
         DATE_FORMAT(d.DocumentDate_Modified, '%Y-%m-%d %H:%i') AS DocumentDate_ModifiedFormatted,
         EXISTS(SELECT 1 FROM dl_DocumentTrack t WHERE t.DocumentId = d.DocumentId AND t.DORVATORUserId = pUserId) AS DocumentTrackOn,
         EXISTS(SELECT 1 FROM dl_DocumentVersion v WHERE v.DocumentId = d.DocumentId) AS DocumentVersionsExist
  FROM dl_Document d WHERE d.DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentByFolderID //
CREATE PROCEDURE dl_SelectDocumentByFolderID(pFolderId INT)
BEGIN
  SELECT * FROM dl_Document WHERE FolderId = pFolderId ORDER BY DocumentName;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentByDocumentName //
CREATE PROCEDURE dl_SelectDocumentByDocumentName(pName NVARCHAR(255), pFolderId INT)
BEGIN
  SELECT * FROM dl_Document WHERE DocumentName = pName AND FolderId = pFolderId;
END //

DROP PROCEDURE IF EXISTS dl_SetDocumentCategories //
CREATE PROCEDURE dl_SetDocumentCategories(pDocumentId INT, pCategoryIds TEXT)
BEGIN
  DECLARE vRest TEXT DEFAULT pCategoryIds;
  DECLARE vItem TEXT;
  DELETE FROM dl_DocumentCategoryAssoc WHERE DocumentId = pDocumentId;
  WHILE vRest IS NOT NULL AND vRest <> '' DO
    SET vItem = TRIM(SUBSTRING_INDEX(vRest, ',', 1));
    SET vRest = IF(LOCATE(',', vRest) > 0, SUBSTRING(vRest, LOCATE(',', vRest) + 1), '');
    IF vItem <> '' THEN INSERT IGNORE INTO dl_DocumentCategoryAssoc (DocumentId, CategoryId) VALUES (pDocumentId, CAST(vItem AS SIGNED)); END IF;
  END WHILE;
END //

DROP PROCEDURE IF EXISTS dl_InsertDocument //
CREATE PROCEDURE dl_InsertDocument(pFolderId INT, pName NVARCHAR(255), pNameInternal NVARCHAR(300), pDescription LONGTEXT, pSize BIGINT, pCategoryIds TEXT,
                                   pUserId INT, pUserName NVARCHAR(100), pUserFullName NVARCHAR(200), pDateExpiration DATETIME)
BEGIN
  DECLARE vId INT;
  -- A file saved over an existing one (same file on disk) stays the same document.
  SELECT DocumentId INTO vId FROM dl_Document WHERE FolderId = pFolderId AND DocumentNameInternal = pNameInternal ORDER BY DocumentId LIMIT 1;
  IF vId IS NOT NULL THEN
    UPDATE dl_Document SET DocumentName = pName, DocumentSize = pSize,
      DocumentDescription = IF(pDescription = '#NODESCRIPTIONUPDATE#', DocumentDescription, pDescription),
      DocumentDate_Modified = NOW(), DORVATORUserId_Modified = pUserId, DORVATORUserName_Modified = pUserName, DORVATORUserFullName_Modified = pUserFullName
    WHERE DocumentId = vId;
    SELECT vId;
  ELSE
  INSERT INTO dl_Document (FolderId, DocumentName, DocumentNameInternal, DocumentDescription, DocumentSize,
    DocumentDate_Uploaded, DORVATORUserId_Uploaded, DORVATORUserName_Uploaded, DORVATORUserFullName_Uploaded,
    DocumentDate_Modified, DORVATORUserId_Modified, DORVATORUserName_Modified, DORVATORUserFullName_Modified, DocumentDate_Expiration)
  VALUES (pFolderId, pName, pNameInternal, IF(pDescription = '#NODESCRIPTIONUPDATE#', '', pDescription), pSize,
    NOW(), pUserId, pUserName, pUserFullName, NOW(), pUserId, pUserName, pUserFullName, pDateExpiration);
  SET vId = LAST_INSERT_ID();
  CALL dl_SetDocumentCategories(vId, pCategoryIds);
  SELECT vId;
  END IF;
END //

DROP PROCEDURE IF EXISTS dl_UpdateDocument //
CREATE PROCEDURE dl_UpdateDocument(pDocumentId INT, pFolderId INT, pName NVARCHAR(255), pNameInternal NVARCHAR(300), pDescription LONGTEXT, pCategoryIds TEXT,
                                   pUserId INT, pUserName NVARCHAR(100), pUserFullName NVARCHAR(200), pDateExpiration DATETIME)
BEGIN
  UPDATE dl_Document SET FolderId = pFolderId, DocumentName = pName, DocumentNameInternal = pNameInternal,
    DocumentDescription = IF(pDescription = '#NODESCRIPTIONUPDATE#', DocumentDescription, pDescription),
    DocumentDate_Modified = NOW(), DORVATORUserId_Modified = pUserId, DORVATORUserName_Modified = pUserName, DORVATORUserFullName_Modified = pUserFullName,
    DocumentDate_Expiration = pDateExpiration
  WHERE DocumentId = pDocumentId;
  IF pCategoryIds IS NOT NULL THEN CALL dl_SetDocumentCategories(pDocumentId, pCategoryIds); END IF;
END //

DROP PROCEDURE IF EXISTS dl_UpdateDocumentFromVersion //
CREATE PROCEDURE dl_UpdateDocumentFromVersion(pDocumentId INT, pName NVARCHAR(255), pDescription LONGTEXT, pSize BIGINT,
  pDateUploaded DATETIME, pUserIdUploaded INT, pUserNameUploaded NVARCHAR(100), pUserFullNameUploaded NVARCHAR(200),
  pDateModified DATETIME, pUserIdModified INT, pUserNameModified NVARCHAR(100), pUserFullNameModified NVARCHAR(200), pDateExpiration DATETIME)
BEGIN
  UPDATE dl_Document SET DocumentName = pName, DocumentDescription = pDescription, DocumentSize = pSize,
    DocumentDate_Uploaded = pDateUploaded, DORVATORUserId_Uploaded = pUserIdUploaded, DORVATORUserName_Uploaded = pUserNameUploaded, DORVATORUserFullName_Uploaded = pUserFullNameUploaded,
    DocumentDate_Modified = pDateModified, DORVATORUserId_Modified = pUserIdModified, DORVATORUserName_Modified = pUserNameModified, DORVATORUserFullName_Modified = pUserFullNameModified,
    DocumentDate_Expiration = pDateExpiration
  WHERE DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_UpdateDocumentNames //
CREATE PROCEDURE dl_UpdateDocumentNames(pPortalId INT, pExtension NVARCHAR(20), pSecureFiles TINYINT)
BEGIN
  IF pSecureFiles = 1 THEN
    UPDATE dl_Document d JOIN dl_Folder f ON f.FolderId = d.FolderId SET d.DocumentNameInternal = CONCAT(d.DocumentNameInternal, pExtension)
    WHERE f.PortalId = pPortalId AND RIGHT(d.DocumentNameInternal, CHAR_LENGTH(pExtension)) <> pExtension;
  ELSE
    UPDATE dl_Document d JOIN dl_Folder f ON f.FolderId = d.FolderId SET d.DocumentNameInternal = LEFT(d.DocumentNameInternal, CHAR_LENGTH(d.DocumentNameInternal) - CHAR_LENGTH(pExtension))
    WHERE f.PortalId = pPortalId AND RIGHT(d.DocumentNameInternal, CHAR_LENGTH(pExtension)) = pExtension;
  END IF;
END //

DROP PROCEDURE IF EXISTS dl_DeleteDocument //
CREATE PROCEDURE dl_DeleteDocument(pDocumentId INT)
BEGIN
  DELETE FROM dl_DocumentCategoryAssoc WHERE DocumentId = pDocumentId;
  DELETE FROM dl_DocumentTrack WHERE DocumentId = pDocumentId;
  DELETE FROM dl_DocumentVersion WHERE DocumentId = pDocumentId;
  DELETE FROM dl_DocumentStats WHERE DocumentId = pDocumentId;
  DELETE FROM dl_Document WHERE DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_InsertDocumentStats //
CREATE PROCEDURE dl_InsertDocumentStats(pDocumentId INT, pTabModuleId INT, pUserId INT, pUserFullName NVARCHAR(200))
BEGIN
  INSERT INTO dl_DocumentStats (DocumentId, TabModuleId, DORVATORUserId, DORVATORUserFullName, DocumentStatsTimestamp) VALUES (pDocumentId, pTabModuleId, pUserId, pUserFullName, NOW());
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentExpiration //
CREATE PROCEDURE dl_SelectDocumentExpiration(pPortalId INT)
BEGIN
  SELECT d.* FROM dl_Document d JOIN dl_Folder f ON f.FolderId = d.FolderId
  WHERE f.PortalId = pPortalId AND d.DocumentDate_Expiration IS NOT NULL AND d.DocumentDate_Expiration <= NOW();
END //

-- ---------------------------------------------------------------- versions

DROP PROCEDURE IF EXISTS dl_SelectDocumentVersion //
CREATE PROCEDURE dl_SelectDocumentVersion(pDocumentVersionId INT)
BEGIN
  SELECT * FROM dl_DocumentVersion WHERE DocumentVersionId = pDocumentVersionId;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentVersionCount //
CREATE PROCEDURE dl_SelectDocumentVersionCount(pDocumentId INT)
BEGIN
  SELECT COUNT(*) FROM dl_DocumentVersion WHERE DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentVersionByDocumentId //
CREATE PROCEDURE dl_selectDocumentVersionByDocumentId(pDocumentId INT)
BEGIN
  SELECT * FROM dl_DocumentVersion WHERE DocumentId = pDocumentId;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentVersionPaging //
CREATE PROCEDURE dl_selectDocumentVersionPaging(pDocumentId INT, pSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT v.*, DATE_FORMAT(v.DocumentDate_Uploaded, '%Y-%m-%d %H:%i') AS DocumentDate_UploadedFormatted,
           DATE_FORMAT(v.DocumentDate_Modified, '%Y-%m-%d %H:%i') AS DocumentDate_ModifiedFormatted
    FROM dl_DocumentVersion v WHERE v.DocumentId = pDocumentId;
  CALL dl_PageTemp(pSort, 'DocumentVersionId DESC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_InsertDocumentVersion //
CREATE PROCEDURE dl_InsertDocumentVersion(pDocumentId INT, pName NVARCHAR(255), pNameInternal NVARCHAR(300), pDescription LONGTEXT, pSize BIGINT,
  pDateUploaded DATETIME, pUserIdUploaded INT, pUserNameUploaded NVARCHAR(100), pUserFullNameUploaded NVARCHAR(200),
  pDateModified DATETIME, pUserIdModified INT, pUserNameModified NVARCHAR(100), pUserFullNameModified NVARCHAR(200), pDateExpiration DATETIME)
BEGIN
  INSERT INTO dl_DocumentVersion (DocumentId, DocumentName, DocumentNameInternal, DocumentDescription, DocumentSize,
    DocumentDate_Uploaded, DORVATORUserId_Uploaded, DORVATORUserName_Uploaded, DORVATORUserFullName_Uploaded,
    DocumentDate_Modified, DORVATORUserId_Modified, DORVATORUserName_Modified, DORVATORUserFullName_Modified, DocumentDate_Expiration)
  VALUES (pDocumentId, pName, pNameInternal, pDescription, pSize, pDateUploaded, pUserIdUploaded, pUserNameUploaded, pUserFullNameUploaded,
    pDateModified, pUserIdModified, pUserNameModified, pUserFullNameModified, pDateExpiration);
  SELECT LAST_INSERT_ID();
END //

DROP PROCEDURE IF EXISTS dl_DeleteDocumentVersion //
CREATE PROCEDURE dl_DeleteDocumentVersion(pDocumentVersionId INT)
BEGIN
  DELETE FROM dl_DocumentVersion WHERE DocumentVersionId = pDocumentVersionId;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentsWithExtraVersions //
CREATE PROCEDURE dl_SelectDocumentsWithExtraVersions(pMaxVersions INT)
BEGIN
  SELECT DocumentId FROM dl_DocumentVersion GROUP BY DocumentId HAVING COUNT(*) > pMaxVersions;
END //

-- ---------------------------------------------------------------- moderation

DROP PROCEDURE IF EXISTS dl_SelectDocumentModerate //
CREATE PROCEDURE dl_SelectDocumentModerate(pDocumentModerateId INT)
BEGIN
  SELECT m.*, DATE_FORMAT(m.DocumentDate_Uploaded, '%Y-%m-%d %H:%i') AS DocumentDate_UploadedFormatted,
         DATE_FORMAT(m.DocumentDate_Modified, '%Y-%m-%d %H:%i') AS DocumentDate_ModifiedFormatted
  FROM dl_DocumentModerate m WHERE m.DocumentModerateId = pDocumentModerateId;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentModerateByDocumentID //
CREATE PROCEDURE dl_SelectDocumentModerateByDocumentID(pDocumentId INT)
BEGIN
  SELECT * FROM dl_DocumentModerate WHERE DocumentId = pDocumentId ORDER BY DocumentModerateId DESC LIMIT 1;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentModerateByDocumentName //
CREATE PROCEDURE dl_SelectDocumentModerateByDocumentName(pName NVARCHAR(255), pFolderId INT)
BEGIN
  SELECT * FROM dl_DocumentModerate WHERE DocumentName = pName AND FolderId = pFolderId ORDER BY DocumentModerateId DESC LIMIT 1;
END //

-- Queue rows that the caller may see: all for '#ADMINROLE#', else rows of folders the caller moderates, or the caller's own.
DROP PROCEDURE IF EXISTS dl_ModerateQueue //
CREATE PROCEDURE dl_ModerateQueue(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pStatus INT, pModeratorUserId INT, pUserRoles TEXT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_queue;
  CREATE TEMPORARY TABLE dl_queue AS
    SELECT m.DocumentModerateId FROM dl_DocumentModerate m JOIN dl_Folder f ON f.FolderId = m.FolderId
    WHERE f.PortalId = pPortalId
      AND (pUserId IS NULL OR m.DORVATORUserId_Uploaded = pUserId)
      AND (pStart IS NULL OR m.DocumentDate_Modified >= pStart)
      AND (pEnd IS NULL OR m.DocumentDate_Modified <= pEnd)
      AND (pStatus IS NULL OR m.DocumentModerateStatus = pStatus)
      AND (pUserRoles = '#ADMINROLE#'
        OR m.DORVATORUserId_Uploaded = pModeratorUserId
        OR EXISTS(SELECT 1 FROM dl_FolderDORVATORRoleAssoc a WHERE a.FolderId = dl_FolderSecurityOwner(m.FolderId) AND a.`Moderate` = 1
                  AND (a.DORVATORRoleName = 'All Users' OR FIND_IN_SET(a.DORVATORRoleName, REPLACE(IFNULL(pUserRoles, ''), '|', ',')) > 0))
        OR EXISTS(SELECT 1 FROM dl_FolderDORVATORUserAssoc a WHERE a.FolderId = dl_FolderSecurityOwner(m.FolderId) AND a.`Moderate` = 1
                  AND a.DORVATORUserId = pModeratorUserId));
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentModerateCount //
CREATE PROCEDURE dl_SelectDocumentModerateCount(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pStatus INT, pModeratorUserId INT, pUserRoles TEXT)
BEGIN
  CALL dl_ModerateQueue(pUserId, pPortalId, pStart, pEnd, pStatus, pModeratorUserId, pUserRoles);
  SELECT COUNT(*) FROM dl_queue;
  DROP TEMPORARY TABLE IF EXISTS dl_queue;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentModeratePaging //
CREATE PROCEDURE dl_selectDocumentModeratePaging(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pSort TEXT, pPageNumber INT, pPageSize INT,
                                                 pStatus INT, pModeratorUserId INT, pUserRoles TEXT)
BEGIN
  CALL dl_ModerateQueue(pUserId, pPortalId, pStart, pEnd, pStatus, pModeratorUserId, pUserRoles);
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT m.*, dl_FolderHierarchy(m.FolderId) AS FolderName,
           DATE_FORMAT(m.DocumentDate_Uploaded, '%Y-%m-%d %H:%i') AS DocumentDate_UploadedFormatted,
           DATE_FORMAT(m.DocumentDate_Modified, '%Y-%m-%d %H:%i') AS DocumentDate_ModifiedFormatted
    FROM dl_DocumentModerate m JOIN dl_queue q ON q.DocumentModerateId = m.DocumentModerateId;
  DROP TEMPORARY TABLE IF EXISTS dl_queue;
  CALL dl_PageTemp(pSort, 'DocumentDate_Modified DESC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_SetDocumentModerateCategories //
CREATE PROCEDURE dl_SetDocumentModerateCategories(pDocumentModerateId INT, pCategoryIds TEXT)
BEGIN
  DECLARE vRest TEXT DEFAULT pCategoryIds;
  DECLARE vItem TEXT;
  DELETE FROM dl_DocumentModerateCategoryAssoc WHERE DocumentModerateId = pDocumentModerateId;
  WHILE vRest IS NOT NULL AND vRest <> '' DO
    SET vItem = TRIM(SUBSTRING_INDEX(vRest, ',', 1));
    SET vRest = IF(LOCATE(',', vRest) > 0, SUBSTRING(vRest, LOCATE(',', vRest) + 1), '');
    IF vItem <> '' THEN INSERT IGNORE INTO dl_DocumentModerateCategoryAssoc (DocumentModerateId, CategoryId) VALUES (pDocumentModerateId, CAST(vItem AS SIGNED)); END IF;
  END WHILE;
END //

DROP PROCEDURE IF EXISTS dl_InsertDocumentModerate //
CREATE PROCEDURE dl_InsertDocumentModerate(pDocumentId INT, pFolderId INT, pName NVARCHAR(255), pNameInternal NVARCHAR(300), pDescription LONGTEXT, pSize BIGINT, pCategoryIds TEXT,
                                           pUserId INT, pUserName NVARCHAR(100), pUserFullName NVARCHAR(200), pStatus INT, pDateExpiration DATETIME)
BEGIN
  DECLARE vId INT;
  INSERT INTO dl_DocumentModerate (DocumentId, FolderId, DocumentName, DocumentNameInternal, DocumentDescription, DocumentSize, DocumentModerateStatus,
    DocumentDate_Uploaded, DORVATORUserId_Uploaded, DORVATORUserName_Uploaded, DORVATORUserFullName_Uploaded,
    DocumentDate_Modified, DORVATORUserId_Modified, DORVATORUserName_Modified, DORVATORUserFullName_Modified, DocumentDate_Expiration)
  VALUES (pDocumentId, pFolderId, pName, pNameInternal, IF(pDescription = '#NODESCRIPTIONUPDATE#', '', pDescription), pSize, pStatus,
    NOW(), pUserId, pUserName, pUserFullName, NOW(), pUserId, pUserName, pUserFullName, pDateExpiration);
  SET vId = LAST_INSERT_ID();
  CALL dl_SetDocumentModerateCategories(vId, pCategoryIds);
  SELECT vId;
END //

DROP PROCEDURE IF EXISTS dl_UpdateDocumentModerate //
CREATE PROCEDURE dl_UpdateDocumentModerate(pDocumentModerateId INT, pFolderId INT, pName NVARCHAR(255), pNameInternal NVARCHAR(300), pDescription LONGTEXT, pCategoryIds TEXT,
                                           pUserId INT, pUserName NVARCHAR(100), pUserFullName NVARCHAR(200), pStatus INT, pDateExpiration DATETIME)
BEGIN
  UPDATE dl_DocumentModerate SET FolderId = pFolderId, DocumentName = pName, DocumentNameInternal = pNameInternal,
    DocumentDescription = IF(pDescription = '#NODESCRIPTIONUPDATE#', DocumentDescription, pDescription), DocumentModerateStatus = pStatus,
    DocumentDate_Modified = NOW(), DORVATORUserId_Modified = pUserId, DORVATORUserName_Modified = pUserName, DORVATORUserFullName_Modified = pUserFullName,
    DocumentDate_Expiration = pDateExpiration
  WHERE DocumentModerateId = pDocumentModerateId;
  IF pCategoryIds IS NOT NULL THEN CALL dl_SetDocumentModerateCategories(pDocumentModerateId, pCategoryIds); END IF;
END //

DROP PROCEDURE IF EXISTS dl_DeleteDocumentModerate //
CREATE PROCEDURE dl_DeleteDocumentModerate(pDocumentModerateId INT)
BEGIN
  DELETE FROM dl_DocumentModerateCategoryAssoc WHERE DocumentModerateId = pDocumentModerateId;
  DELETE FROM dl_DocumentModerate WHERE DocumentModerateId = pDocumentModerateId;
END //

-- ---------------------------------------------------------------- tracking

-- Subscribers of a document: its own trackers and the trackers of its folder.
DROP PROCEDURE IF EXISTS dl_SelectDocumentTrack //
CREATE PROCEDURE dl_SelectDocumentTrack(pDocumentId INT)
BEGIN
  SELECT DISTINCT d.FolderId, f.PortalId, d.DocumentName, u.Email AS DORVATORUserEmail
  FROM dl_Document d JOIN dl_Folder f ON f.FolderId = d.FolderId
  JOIN (SELECT DORVATORUserId FROM dl_DocumentTrack WHERE DocumentId = pDocumentId
        UNION SELECT t.DORVATORUserId FROM dl_FolderTrack t JOIN dl_Document d2 ON d2.FolderId = t.FolderId WHERE d2.DocumentId = pDocumentId) s
  JOIN Users u ON u.UserID = s.DORVATORUserId
  WHERE d.DocumentId = pDocumentId AND u.Email IS NOT NULL AND u.Email <> '';
END //

DROP PROCEDURE IF EXISTS dl_TrackList //
CREATE PROCEDURE dl_TrackList(pFolderId INT, pUserId INT, pPortalId INT)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT d.DocumentId, d.FolderId, dl_FolderHierarchy(d.FolderId) AS FolderHierarchy, d.DocumentName, t.DORVATORUserId AS DORVATORUserId,
           u.Username AS DORVATORUserName, u.DisplayName AS DORVATORUserFullName
    FROM dl_DocumentTrack t JOIN dl_Document d ON d.DocumentId = t.DocumentId JOIN dl_Folder f ON f.FolderId = d.FolderId
    LEFT JOIN Users u ON u.UserID = t.DORVATORUserId
    WHERE f.PortalId = pPortalId AND (pFolderId IS NULL OR d.FolderId = pFolderId) AND (pUserId IS NULL OR t.DORVATORUserId = pUserId);
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentTrackCount //
CREATE PROCEDURE dl_SelectDocumentTrackCount(pFolderId INT, pUserId INT, pPortalId INT)
BEGIN
  CALL dl_TrackList(pFolderId, pUserId, pPortalId);
  SELECT COUNT(*) FROM dl_tmp;
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentTrackPaging //
CREATE PROCEDURE dl_selectDocumentTrackPaging(pFolderId INT, pUserId INT, pPortalId INT, pSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  CALL dl_TrackList(pFolderId, pUserId, pPortalId);
  CALL dl_PageTemp(pSort, 'DocumentName ASC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_InsertDocumentTrack //
CREATE PROCEDURE dl_InsertDocumentTrack(pDocumentId INT, pUserId INT)
BEGIN
  INSERT IGNORE INTO dl_DocumentTrack (DocumentId, DORVATORUserId) VALUES (pDocumentId, pUserId);
END //

DROP PROCEDURE IF EXISTS dl_DeleteDocumentTrack //
CREATE PROCEDURE dl_DeleteDocumentTrack(pDocumentId INT, pUserId INT)
BEGIN
  DELETE FROM dl_DocumentTrack WHERE DocumentId = pDocumentId AND DORVATORUserId = pUserId;
END //

-- ---------------------------------------------------------------- statistics

DROP PROCEDURE IF EXISTS dl_DeleteStats //
CREATE PROCEDURE dl_DeleteStats(pTimestamp DATETIME)
BEGIN
  DELETE FROM dl_DocumentStats WHERE DocumentStatsTimestamp < pTimestamp;
  DELETE FROM dl_FolderStats WHERE FolderStatsTimestamp < pTimestamp;
  DELETE FROM dl_CategoryStats WHERE CategoryStatsTimestamp < pTimestamp;
END //

DROP PROCEDURE IF EXISTS dl_DocumentStatsList //
CREATE PROCEDURE dl_DocumentStatsList(pFolderId INT, pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT s.DocumentId, d.FolderId, dl_FolderHierarchy(d.FolderId) AS FolderHierarchy, d.DocumentName, COUNT(*) AS Downloads
    FROM dl_DocumentStats s JOIN dl_Document d ON d.DocumentId = s.DocumentId JOIN dl_Folder f ON f.FolderId = d.FolderId
    WHERE f.PortalId = pPortalId AND (pFolderId IS NULL OR d.FolderId = pFolderId) AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
      AND (pStart IS NULL OR s.DocumentStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.DocumentStatsTimestamp <= pEnd)
    GROUP BY s.DocumentId, d.FolderId, d.DocumentName;
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentStatsCount //
CREATE PROCEDURE dl_SelectDocumentStatsCount(pFolderId INT, pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  CALL dl_DocumentStatsList(pFolderId, pUserId, pPortalId, pStart, pEnd);
  SELECT COUNT(*) FROM dl_tmp;
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
END //

DROP PROCEDURE IF EXISTS dl_selectDocumentStatsPaging //
CREATE PROCEDURE dl_selectDocumentStatsPaging(pFolderId INT, pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  CALL dl_DocumentStatsList(pFolderId, pUserId, pPortalId, pStart, pEnd);
  CALL dl_PageTemp(pSort, 'Downloads DESC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_SelectDocumentStatsFK //
CREATE PROCEDURE dl_SelectDocumentStatsFK(pDocumentId INT, pUserId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  SELECT s.DocumentId, s.DocumentStatsTimestamp, s.DORVATORUserId, u.Username AS DORVATORUserName,
         IFNULL(s.DORVATORUserFullName, u.DisplayName) AS DORVATORUserFullName, t.TabName
  FROM dl_DocumentStats s LEFT JOIN Users u ON u.UserID = s.DORVATORUserId
  LEFT JOIN TabModules tm ON tm.TabModuleID = s.TabModuleId LEFT JOIN Tabs t ON t.TabID = tm.TabID
  WHERE s.DocumentId = pDocumentId AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
    AND (pStart IS NULL OR s.DocumentStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.DocumentStatsTimestamp <= pEnd)
  ORDER BY s.DocumentStatsTimestamp DESC;
END //

DROP PROCEDURE IF EXISTS dl_FolderStatsList //
CREATE PROCEDURE dl_FolderStatsList(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT s.FolderId, dl_FolderHierarchy(s.FolderId) AS FolderHierarchy, COUNT(*) AS Views
    FROM dl_FolderStats s JOIN dl_Folder f ON f.FolderId = s.FolderId
    WHERE f.PortalId = pPortalId AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
      AND (pStart IS NULL OR s.FolderStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.FolderStatsTimestamp <= pEnd)
    GROUP BY s.FolderId;
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderStatsCount //
CREATE PROCEDURE dl_SelectFolderStatsCount(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  CALL dl_FolderStatsList(pUserId, pPortalId, pStart, pEnd);
  SELECT COUNT(*) FROM dl_tmp;
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
END //

DROP PROCEDURE IF EXISTS dl_selectFolderStatsPaging //
CREATE PROCEDURE dl_selectFolderStatsPaging(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  CALL dl_FolderStatsList(pUserId, pPortalId, pStart, pEnd);
  CALL dl_PageTemp(pSort, 'Views DESC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_SelectFolderStatsFK //
CREATE PROCEDURE dl_SelectFolderStatsFK(pFolderId INT, pUserId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  SELECT s.FolderId, s.FolderStatsTimestamp, u.Username AS DORVATORUserName,
         IFNULL(s.DORVATORUserFullName, u.DisplayName) AS DORVATORUserFullName, t.TabName
  FROM dl_FolderStats s LEFT JOIN Users u ON u.UserID = s.DORVATORUserId
  LEFT JOIN TabModules tm ON tm.TabModuleID = s.TabModuleId LEFT JOIN Tabs t ON t.TabID = tm.TabID
  WHERE s.FolderId = pFolderId AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
    AND (pStart IS NULL OR s.FolderStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.FolderStatsTimestamp <= pEnd)
  ORDER BY s.FolderStatsTimestamp DESC;
END //

DROP PROCEDURE IF EXISTS dl_CategoryStatsList //
CREATE PROCEDURE dl_CategoryStatsList(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
  CREATE TEMPORARY TABLE dl_tmp AS
    SELECT s.CategoryId, dl_CategoryHierarchy(s.CategoryId) AS CategoryHierarchy, COUNT(*) AS Views
    FROM dl_CategoryStats s JOIN dl_Category c ON c.CategoryId = s.CategoryId
    WHERE c.PortalId = pPortalId AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
      AND (pStart IS NULL OR s.CategoryStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.CategoryStatsTimestamp <= pEnd)
    GROUP BY s.CategoryId;
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryStatsCount //
CREATE PROCEDURE dl_SelectCategoryStatsCount(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  CALL dl_CategoryStatsList(pUserId, pPortalId, pStart, pEnd);
  SELECT COUNT(*) FROM dl_tmp;
  DROP TEMPORARY TABLE IF EXISTS dl_tmp;
END //

DROP PROCEDURE IF EXISTS dl_selectCategoryStatsPaging //
CREATE PROCEDURE dl_selectCategoryStatsPaging(pUserId INT, pPortalId INT, pStart DATETIME, pEnd DATETIME, pSort TEXT, pPageNumber INT, pPageSize INT)
BEGIN
  CALL dl_CategoryStatsList(pUserId, pPortalId, pStart, pEnd);
  CALL dl_PageTemp(pSort, 'Views DESC', pPageNumber, pPageSize);
END //

DROP PROCEDURE IF EXISTS dl_SelectCategoryStatsFK //
CREATE PROCEDURE dl_SelectCategoryStatsFK(pCategoryId INT, pUserId INT, pStart DATETIME, pEnd DATETIME)
BEGIN
  SELECT s.CategoryId, s.CategoryStatsTimestamp, u.Username AS DORVATORUserName,
         IFNULL(s.DORVATORUserFullName, u.DisplayName) AS DORVATORUserFullName, t.TabName
  FROM dl_CategoryStats s LEFT JOIN Users u ON u.UserID = s.DORVATORUserId
  LEFT JOIN TabModules tm ON tm.TabModuleID = s.TabModuleId LEFT JOIN Tabs t ON t.TabID = tm.TabID
  WHERE s.CategoryId = pCategoryId AND (pUserId IS NULL OR s.DORVATORUserId = pUserId)
    AND (pStart IS NULL OR s.CategoryStatsTimestamp >= pStart) AND (pEnd IS NULL OR s.CategoryStatsTimestamp <= pEnd)
  ORDER BY s.CategoryStatsTimestamp DESC;
END //

DELIMITER ;

CALL RegisterModuleControl('DocumentLibrary', '', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibrary.ascx', 'Document Library', 0);
CALL RegisterModuleControl('DocumentLibrary', 'Settings', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibrarySettings.ascx', 'Document Library Settings', 2);
CALL RegisterModuleControl('DocumentLibrary', 'moderate', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibraryModerate.ascx', 'Moderate', 0);
CALL RegisterModuleControl('DocumentLibrary', 'track', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibrary_Track.ascx', 'My Tracked Documents', 0);
CALL RegisterModuleControl('DocumentLibrary', 'statsdoc', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibraryStatsDoc.ascx', 'Document Statistics', 1);
CALL RegisterModuleControl('DocumentLibrary', 'statsfol', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibraryStatsFol.ascx', 'Folder Statistics', 1);
CALL RegisterModuleControl('DocumentLibrary', 'statscat', 'DesktopModules/DrameTra/DocumentLibrary/DocumentLibraryStatsCat.ascx', 'Category Statistics', 1);

-- The business controller the host calls for upgrades and search items; the module's friendly name and version, the ones the
-- Search Crawler looks for (its definition keeps the name "DocumentLibrary" that the search items and the import look for),
-- the version being the one whose upgrade step the controller holds.
UPDATE DesktopModules SET BusinessControllerClass = 'DotNetNuke.Professional.DocumentLibrary.DocumentLibraryController, DotNetNuke.Professional.DocumentLibrary',
  FriendlyName = 'Document Library', Version = '04.01.03'
WHERE ModuleName = 'DocumentLibrary';
