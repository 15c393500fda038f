// Stand-in for the platform's ServerInfo: one web server of the site (table WebServers).
using System;

namespace DotNetNuke.Entities.Host
{
    [Serializable]
    public partial class ServerInfo
    {
        public ServerInfo()
        {
            ServerID = -1;
            IISAppName = "";
            Url = "";
            Enabled = true;
        }

        public int ServerID { get; set; }
        public string ServerName { get; set; }
        public string IISAppName { get; set; }
        public string Url { get; set; }
        public bool Enabled { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastActivityDate { get; set; }
    }
}
