// Stand-in for the platform's PortalController: portals, their aliases and settings.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Web;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Portals
{
    public partial class PortalController
    {
        private static readonly PortalController instance = new PortalController();

        internal const string PortalSelect =
            "SELECT p.*, ar.RoleName AS AdministratorRoleName FROM Portals p LEFT JOIN Roles ar ON ar.RoleID = p.AdministratorRoleId ";

        public static PortalController Instance
        {
            get { return instance; }
        }

        public static PortalSettings GetCurrentPortalSettings()
        {
            // The platform only returns what Items["PortalSettings"] holds, which is null when
            // that slot is empty; this stub builds the settings and stores them there on first
            // use.
            var context = HttpContext.Current;
            if (context == null) return null;
            // Requests other than the host page (web services, handlers) get the portal of their alias.
            if (context.Items["PortalSettings"] == null)
            {
                HttpRequest request;
                try
                {
                    request = context.Request;
                }
                catch (HttpException)
                {
                    return null;
                }
                int tabId;
                if (!int.TryParse(request.QueryString["tabid"], out tabId)) tabId = -1;
                context.Items["PortalSettings"] = new PortalSettings(tabId, GetPortalAliasByRequest(request));
            }
            return context.Items["PortalSettings"] as PortalSettings;
        }

        public PortalInfo GetPortal(int PortalId)
        {
            return CBO.FillObject<PortalInfo>(DataProvider.Instance().Query(PortalSelect + "WHERE p.PortalID = @p0", PortalId));
        }

        public ArrayList GetPortals()
        {
            return CBO.FillCollection(DataProvider.Instance().Query(PortalSelect + "ORDER BY p.PortalID"), typeof(PortalInfo));
        }

        public static Dictionary<string, string> GetPortalSettingsDictionary(int portalId)
        {
            var settings = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            using (var dr = DataProvider.Instance().Query("SELECT SettingName, SettingValue FROM PortalSettings WHERE PortalID = @p0", portalId))
            {
                while (dr.Read()) settings[dr.GetString(0)] = dr.IsDBNull(1) ? "" : dr.GetString(1);
            }
            return settings;
        }

        public static string GetPortalSetting(string settingName, int portalID, string defaultValue)
        {
            string value;
            return GetPortalSettingsDictionary(portalID).TryGetValue(settingName, out value) ? value : defaultValue;
        }

        public static void UpdatePortalSetting(int portalID, string settingName, string settingValue)
        {
            // This only writes the row; the platform's three-argument overload also clears the
            // cache, which this stub does only in the four-argument overload.
            DataProvider.Instance().Execute("REPLACE INTO PortalSettings (PortalID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", portalID, settingName, settingValue);
        }

        // The alias that matches the request's host and path, else the portal's first alias.
        internal static PortalAliasInfo GetPortalAliasByRequest(HttpRequest request)
        {
            var alias = Globals.GetDomainName(request).ToLowerInvariant();
            var found = PortalAliasController.GetPortalAliasInfo(alias);
            if (found == null)
            {
                found = CBO.FillObject<PortalAliasInfo>(DataProvider.Instance().Query("SELECT * FROM PortalAlias ORDER BY IsPrimary DESC, PortalAliasID LIMIT 1"));
                found.HTTPAlias = alias;
            }
            return found;
        }
    }
}
