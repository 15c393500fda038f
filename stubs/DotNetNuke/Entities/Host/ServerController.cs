// Stand-in for the platform's ServerController: the site's web servers (table WebServers).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Web.Hosting;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Host
{
    public partial class ServerController
    {
        private const string Columns = "ServerID, ServerName, IISAppName, URL AS Url, Enabled, CreatedDate, LastActivityDate";

        /// <summary>The application name is needed to tell servers apart when enabled servers share a name.</summary>
        public static bool UseAppName
        {
            get
            {
                var enabled = GetServers().Where(s => s.Enabled).ToList();
                return enabled.Select(s => s.ServerName.ToLowerInvariant()).Distinct().Count() < enabled.Count;
            }
        }

        /// <summary>
        /// Reads the WebServers table on every call and keeps no cache, whereas the platform keeps
        /// the server list in its data cache and serves it from there.
        /// </summary>
        public static List<ServerInfo> GetServers()
        {
            return CBO.FillCollection<ServerInfo>(DataProvider.Instance().Query("SELECT " + Columns + " FROM WebServers ORDER BY ServerName"));
        }

        public static void UpdateServer(ServerInfo server)
        {
            DataProvider.Instance().Execute("UPDATE WebServers SET URL = @p1, Enabled = @p2 WHERE ServerID = @p0",
                                            server.ServerID, server.Url, server.Enabled);
        }

        public static void DeleteServer(int serverId)
        {
            DataProvider.Instance().Execute("DELETE FROM WebServers WHERE ServerID = @p0", serverId);
        }

        /// <summary>Registers this server and application (the host calls it as the application starts).</summary>
        public static void UpdateServerActivity(ServerInfo server)
        {
            int updated = DataProvider.Instance().Execute(
                "UPDATE WebServers SET LastActivityDate = NOW() WHERE ServerName = @p0 AND IISAppName = @p1",
                server.ServerName, server.IISAppName);
            if (updated == 0)
            {
                DataProvider.Instance().Execute("INSERT INTO WebServers (ServerName, IISAppName, URL, Enabled) VALUES (@p0, @p1, @p2, 1)",
                                                server.ServerName, server.IISAppName, server.Url);
            }
        }

        /// <summary>This server, as the host registers it.</summary>
        public static ServerInfo GetCurrentServer(string url)
        {
            return new ServerInfo { ServerName = DotNetNuke.Common.Globals.ServerName, IISAppName = HostingEnvironment.ApplicationID ?? "", Url = url };
        }
    }
}
