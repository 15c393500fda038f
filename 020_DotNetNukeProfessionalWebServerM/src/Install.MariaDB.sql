-- 020 Web Server Manager: the module's registration (host only).
CALL RegisterModuleControl('Web Server Manager', '', 'DesktopModules/DrameTra/WebServerManager/EditServers.ascx', 'Web Server Manager', 3);
