-- 014 Health Monitor: the HEALTH_MONITOR log type and the module's registration.
-- The platform's log types (EventLogTypes) come with the first part that registers one.
CREATE TABLE IF NOT EXISTS EventLogTypes (
    LogTypeKey VARCHAR(35) NOT NULL PRIMARY KEY,
    LogTypeFriendlyName VARCHAR(50) NOT NULL,
    LogTypeDescription VARCHAR(128) NULL,
    LogTypeCSSClass VARCHAR(40) NULL
);

INSERT IGNORE INTO EventLogTypes (LogTypeKey, LogTypeFriendlyName, LogTypeDescription, LogTypeCSSClass)
VALUES ('HEALTH_MONITOR', 'Health Monitor', 'A health check of the site', 'OperationSuccess');

CALL RegisterModuleControl('Health Monitor', '', 'DesktopModules/DrameTra/HealthMonitor/HealthView.ascx', 'Health Monitor', 3);
