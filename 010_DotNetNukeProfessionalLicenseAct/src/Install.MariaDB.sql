-- 010 Licence Activation: the licence store and the module's registration.
CREATE TABLE IF NOT EXISTS Licenses (
    LicenseID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
    Email NVARCHAR(256) NULL,
    Invoice NVARCHAR(100) NULL,
    HostName NVARCHAR(256) NULL,
    DevLicense BIT NOT NULL DEFAULT 0,
    LicenseKey TEXT NULL
);

DELIMITER //
CREATE PROCEDURE GetLicense(IN pLicenseID INT)
BEGIN
    SELECT LicenseID, Email, Invoice, HostName, DevLicense, LicenseKey FROM Licenses WHERE LicenseID = pLicenseID;
END //

CREATE PROCEDURE GetLicenses()
BEGIN
    SELECT LicenseID, Email, Invoice, HostName, DevLicense, LicenseKey FROM Licenses ORDER BY LicenseID;
END //

CREATE PROCEDURE SaveLicense(IN pLicenseID INT, IN pEmail NVARCHAR(256), IN pInvoice NVARCHAR(100),
                             IN pHostName NVARCHAR(256), IN pDevLicense BIT, IN pLicenseKey TEXT)
BEGIN
    IF EXISTS (SELECT 1 FROM Licenses WHERE LicenseID = pLicenseID) THEN
        UPDATE Licenses SET Email = pEmail, Invoice = pInvoice, HostName = pHostName, DevLicense = pDevLicense,
               LicenseKey = pLicenseKey
        WHERE LicenseID = pLicenseID;
        SELECT pLicenseID;
    ELSE
        INSERT INTO Licenses (Email, Invoice, HostName, DevLicense, LicenseKey)
        VALUES (pEmail, pInvoice, pHostName, pDevLicense, pLicenseKey);
        SELECT LAST_INSERT_ID();
    END IF;
END //

CREATE PROCEDURE DeleteLicense(IN pLicenseID INT)
BEGIN
    DELETE FROM Licenses WHERE LicenseID = pLicenseID;
END //
DELIMITER ;

CALL RegisterModuleControl('Licence Activation', '', 'DesktopModules/DrameTra/LicenseActivation/ViewLicx.ascx', 'Licence Activation', 3);
