// Stand-in for the platform's progress of copying a portal's users (Cancel stops the copy).
using System;

namespace DotNetNuke.Entities.Portals
{
    public partial class UserCopiedEventArgs : EventArgs
    {
        public bool Cancel { get; set; }

        public string PortalName { get; set; }

        public float TotalUsers { get; set; }

        public string UserName { get; set; }

        public float UserNo { get; set; }
    }
}
