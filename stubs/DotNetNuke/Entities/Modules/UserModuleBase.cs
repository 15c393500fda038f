// Stand-in for the platform's UserModuleBase: a module control about users; its settings are portal settings,
// with the platform's defaults where none is stored.
using System;
using DotNetNuke.Entities.Portals;

namespace DotNetNuke.Entities.Modules
{
    public partial class UserModuleBase : PortalModuleBase
    {
        public static object GetSetting(int portalId, string settingKey)
        {
            string value = PortalController.GetPortalSetting(settingKey, portalId, null);
            if (value == null)
            {
                return DefaultSetting(settingKey);
            }
            if (settingKey == "Display_Mode")
            {
                return (DisplayMode)Enum.Parse(typeof(DisplayMode), value);
            }
            return value;
        }

        private static object DefaultSetting(string settingKey)
        {
            switch (settingKey)
            {
                case "Display_Mode":
                    return DisplayMode.All;
                case "Records_PerPage":
                    return 10;
                case "Display_SuppressPager":
                    return true;
                case "Column_DisplayName":
                case "Column_Email":
                case "Column_CreatedDate":
                    return true;
            }
            return settingKey.StartsWith("Column_") ? (object)false : null;
        }
    }
}
