-- 007 User Switcher: the module's registration (host only).
CALL RegisterModuleControl('User Switcher', '', 'DesktopModules/DrameTra/UserSwitcher/View.ascx', 'User Switcher', 3);
