-- 008 Integrity Checker: the module on a host page, and its integrity report registered with the platform dashboard.
CALL RegisterModuleControl('Integrity Checker', '', 'DesktopModules/DotNetNuke/Professional/IntegrityChecker/Integrity.ascx', 'Integrity Checker', 3);

-- The platform dashboard's registered controls (its stand-in reads them; 008 is the first part that registers one).
CREATE TABLE IF NOT EXISTS Dashboard_Controls (
  DashboardControlID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DashboardControlKey VARCHAR(50) NOT NULL,
  IsEnabled TINYINT(1) NOT NULL DEFAULT 1,
  DashboardControlSrc VARCHAR(250) NULL,
  DashboardControlLocalResources VARCHAR(250) NULL,
  ControllerClass VARCHAR(250) NULL,
  ViewOrder INT NOT NULL DEFAULT 0,
  UNIQUE KEY IX_Dashboard_Controls (DashboardControlKey)
);

INSERT IGNORE INTO Dashboard_Controls (DashboardControlKey, IsEnabled, DashboardControlSrc, DashboardControlLocalResources, ControllerClass, ViewOrder)
  VALUES ('FileIntegrity', 1, 'DesktopModules/DotNetNuke/Professional/IntegrityChecker/Integrity.ascx',
          'DesktopModules/DotNetNuke/Professional/IntegrityChecker/App_LocalResources/Integrity.ascx.resx',
          'DotNetNuke.Professional.IntegrityChecker.FileIntegrity.FileIntegrityDashboardDataExporter, DotNetNuke.Professional.IntegrityChecker', 10);
