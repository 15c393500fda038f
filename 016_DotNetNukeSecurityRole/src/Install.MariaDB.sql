-- ASP.NET's role store for DNNSQLRoleProvider (SqlRoleProvider) on MariaDB: the application-services role
-- tables, the schema-version row and the aspnet_* routines with SQL Server's names, parameters, results and
-- return codes. Routines that return a code are functions (the provider reads @ReturnVal); the others are
-- procedures returning rows. Users are the site's users (table Users).

CREATE TABLE IF NOT EXISTS aspnet_Applications (
    ApplicationId INT AUTO_INCREMENT PRIMARY KEY,
    ApplicationName NVARCHAR(256) NOT NULL,
    LoweredApplicationName NVARCHAR(256) NOT NULL UNIQUE
);

CREATE TABLE IF NOT EXISTS aspnet_Roles (
    RoleId INT AUTO_INCREMENT PRIMARY KEY,
    ApplicationId INT NOT NULL,
    RoleName NVARCHAR(256) NOT NULL,
    LoweredRoleName NVARCHAR(256) NOT NULL,
    UNIQUE (ApplicationId, LoweredRoleName)
);

CREATE TABLE IF NOT EXISTS aspnet_UsersInRoles (
    UserId INT NOT NULL,
    RoleId INT NOT NULL,
    PRIMARY KEY (UserId, RoleId)
);

CREATE TABLE IF NOT EXISTS aspnet_SchemaVersions (
    Feature NVARCHAR(128) NOT NULL PRIMARY KEY,
    CompatibleSchemaVersion NVARCHAR(128) NOT NULL,
    IsCurrentVersion BIT NOT NULL
);

REPLACE INTO aspnet_SchemaVersions (Feature, CompatibleSchemaVersion, IsCurrentVersion) VALUES ('role manager', '1', 1);

DELIMITER //

CREATE OR REPLACE FUNCTION aspnet_CheckSchemaVersion(Feature NVARCHAR(128), CompatibleSchemaVersion NVARCHAR(128)) RETURNS INT
BEGIN
    IF EXISTS (SELECT 1 FROM aspnet_SchemaVersions v WHERE v.Feature = LOWER(Feature) AND v.CompatibleSchemaVersion = CompatibleSchemaVersion) THEN
        RETURN 0;
    END IF;
    RETURN 1;
END //

CREATE OR REPLACE FUNCTION aspnet_Roles_CreateRole(ApplicationName NVARCHAR(256), RoleName NVARCHAR(256)) RETURNS INT
BEGIN
    DECLARE appId INT;
    INSERT IGNORE INTO aspnet_Applications (ApplicationName, LoweredApplicationName) VALUES (ApplicationName, LOWER(ApplicationName));
    SELECT a.ApplicationId INTO appId FROM aspnet_Applications a WHERE a.LoweredApplicationName = LOWER(ApplicationName);
    IF EXISTS (SELECT 1 FROM aspnet_Roles r WHERE r.ApplicationId = appId AND r.LoweredRoleName = LOWER(RoleName)) THEN
        RETURN 1;
    END IF;
    INSERT INTO aspnet_Roles (ApplicationId, RoleName, LoweredRoleName) VALUES (appId, RoleName, LOWER(RoleName));
    RETURN 0;
END //

CREATE OR REPLACE FUNCTION aspnet_Roles_DeleteRole(ApplicationName NVARCHAR(256), RoleName NVARCHAR(256), DeleteOnlyIfRoleIsEmpty BIT) RETURNS INT
BEGIN
    DECLARE id INT DEFAULT NULL;
    SELECT r.RoleId INTO id FROM aspnet_Roles r JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND r.LoweredRoleName = LOWER(RoleName);
    IF id IS NULL THEN
        RETURN 1;
    END IF;
    IF DeleteOnlyIfRoleIsEmpty <> 0 AND EXISTS (SELECT 1 FROM aspnet_UsersInRoles ur WHERE ur.RoleId = id) THEN
        RETURN 2;
    END IF;
    DELETE FROM aspnet_UsersInRoles WHERE aspnet_UsersInRoles.RoleId = id;
    DELETE FROM aspnet_Roles WHERE aspnet_Roles.RoleId = id;
    RETURN 0;
END //

CREATE OR REPLACE FUNCTION aspnet_Roles_RoleExists(ApplicationName NVARCHAR(256), RoleName NVARCHAR(256)) RETURNS INT
BEGIN
    IF EXISTS (SELECT 1 FROM aspnet_Roles r JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
               WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND r.LoweredRoleName = LOWER(RoleName)) THEN
        RETURN 1;
    END IF;
    RETURN 0;
END //

CREATE OR REPLACE PROCEDURE aspnet_Roles_GetAllRoles(ApplicationName NVARCHAR(256))
BEGIN
    SELECT r.RoleName FROM aspnet_Roles r JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) ORDER BY r.RoleName;
END //

CREATE OR REPLACE FUNCTION aspnet_UsersInRoles_IsUserInRole(ApplicationName NVARCHAR(256), UserName NVARCHAR(256), RoleName NVARCHAR(256)) RETURNS INT
BEGIN
    DECLARE userId INT DEFAULT NULL;
    DECLARE roleId INT DEFAULT NULL;
    SELECT u.UserID INTO userId FROM Users u WHERE LOWER(u.Username) = LOWER(UserName);
    IF userId IS NULL THEN
        RETURN 2;
    END IF;
    SELECT r.RoleId INTO roleId FROM aspnet_Roles r JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND r.LoweredRoleName = LOWER(RoleName);
    IF roleId IS NULL THEN
        RETURN 3;
    END IF;
    IF EXISTS (SELECT 1 FROM aspnet_UsersInRoles ur WHERE ur.UserId = userId AND ur.RoleId = roleId) THEN
        RETURN 1;
    END IF;
    RETURN 0;
END //

CREATE OR REPLACE PROCEDURE aspnet_UsersInRoles_GetRolesForUser(ApplicationName NVARCHAR(256), UserName NVARCHAR(256))
BEGIN
    SELECT r.RoleName FROM aspnet_Roles r
        JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        JOIN aspnet_UsersInRoles ur ON ur.RoleId = r.RoleId
        JOIN Users u ON u.UserID = ur.UserId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND LOWER(u.Username) = LOWER(UserName)
        ORDER BY r.RoleName;
END //

CREATE OR REPLACE PROCEDURE aspnet_UsersInRoles_GetUsersInRoles(ApplicationName NVARCHAR(256), RoleName NVARCHAR(256))
BEGIN
    SELECT u.Username FROM Users u
        JOIN aspnet_UsersInRoles ur ON ur.UserId = u.UserID
        JOIN aspnet_Roles r ON r.RoleId = ur.RoleId
        JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND r.LoweredRoleName = LOWER(RoleName)
        ORDER BY u.Username;
END //

CREATE OR REPLACE PROCEDURE aspnet_UsersInRoles_FindUsersInRole(ApplicationName NVARCHAR(256), RoleName NVARCHAR(256), UserNameToMatch NVARCHAR(256))
BEGIN
    SELECT u.Username FROM Users u
        JOIN aspnet_UsersInRoles ur ON ur.UserId = u.UserID
        JOIN aspnet_Roles r ON r.RoleId = ur.RoleId
        JOIN aspnet_Applications a ON a.ApplicationId = r.ApplicationId
        WHERE a.LoweredApplicationName = LOWER(ApplicationName) AND r.LoweredRoleName = LOWER(RoleName)
          AND LOWER(u.Username) LIKE LOWER(UserNameToMatch)
        ORDER BY u.Username;
END //

-- UserNames and RoleNames are comma-separated lists (the provider refuses commas inside names).
CREATE OR REPLACE FUNCTION aspnet_UsersInRoles_AddUsersToRoles(ApplicationName NVARCHAR(256), UserNames NVARCHAR(4000), RoleNames NVARCHAR(4000), CurrentTimeUtc DATETIME) RETURNS INT
BEGIN
    DECLARE appId INT DEFAULT NULL;
    SELECT a.ApplicationId INTO appId FROM aspnet_Applications a WHERE a.LoweredApplicationName = LOWER(ApplicationName);
    IF (SELECT COUNT(*) FROM Users u WHERE FIND_IN_SET(LOWER(u.Username), LOWER(UserNames))) < 1 + LENGTH(UserNames) - LENGTH(REPLACE(UserNames, ',', ''))
       OR (SELECT COUNT(*) FROM aspnet_Roles r WHERE r.ApplicationId = appId AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames))) < 1 + LENGTH(RoleNames) - LENGTH(REPLACE(RoleNames, ',', '')) THEN
        RETURN 2;
    END IF;
    IF EXISTS (SELECT 1 FROM aspnet_UsersInRoles ur JOIN Users u ON u.UserID = ur.UserId JOIN aspnet_Roles r ON r.RoleId = ur.RoleId
               WHERE r.ApplicationId = appId AND FIND_IN_SET(LOWER(u.Username), LOWER(UserNames)) AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames))) THEN
        RETURN 3;
    END IF;
    INSERT INTO aspnet_UsersInRoles (UserId, RoleId)
        SELECT u.UserID, r.RoleId FROM Users u JOIN aspnet_Roles r
        WHERE r.ApplicationId = appId AND FIND_IN_SET(LOWER(u.Username), LOWER(UserNames)) AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames));
    RETURN 0;
END //

CREATE OR REPLACE FUNCTION aspnet_UsersInRoles_RemoveUsersFromRoles(ApplicationName NVARCHAR(256), UserNames NVARCHAR(4000), RoleNames NVARCHAR(4000)) RETURNS INT
BEGIN
    DECLARE appId INT DEFAULT NULL;
    SELECT a.ApplicationId INTO appId FROM aspnet_Applications a WHERE a.LoweredApplicationName = LOWER(ApplicationName);
    IF (SELECT COUNT(*) FROM Users u WHERE FIND_IN_SET(LOWER(u.Username), LOWER(UserNames))) < 1 + LENGTH(UserNames) - LENGTH(REPLACE(UserNames, ',', '')) THEN
        RETURN 1;
    END IF;
    IF (SELECT COUNT(*) FROM aspnet_Roles r WHERE r.ApplicationId = appId AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames))) < 1 + LENGTH(RoleNames) - LENGTH(REPLACE(RoleNames, ',', '')) THEN
        RETURN 2;
    END IF;
    IF (SELECT COUNT(*) FROM aspnet_UsersInRoles ur JOIN Users u ON u.UserID = ur.UserId JOIN aspnet_Roles r ON r.RoleId = ur.RoleId
        WHERE r.ApplicationId = appId AND FIND_IN_SET(LOWER(u.Username), LOWER(UserNames)) AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames)))
       < (1 + LENGTH(UserNames) - LENGTH(REPLACE(UserNames, ',', ''))) * (1 + LENGTH(RoleNames) - LENGTH(REPLACE(RoleNames, ',', ''))) THEN
        RETURN 3;
    END IF;
    DELETE ur FROM aspnet_UsersInRoles ur JOIN Users u ON u.UserID = ur.UserId JOIN aspnet_Roles r ON r.RoleId = ur.RoleId
        WHERE r.ApplicationId = appId AND FIND_IN_SET(LOWER(u.Username), LOWER(UserNames)) AND FIND_IN_SET(r.LoweredRoleName, LOWER(RoleNames));
    RETURN 0;
END //

DELIMITER ;
