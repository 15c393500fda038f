-- 009 My Modules: the desktop module and its view control (the seed gives it a page).
CALL RegisterModuleControl('My Modules', '', 'DesktopModules/MyModules/ViewMyModules.ascx', 'My Modules', 0);
