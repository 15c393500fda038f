/*
 * Plain data holder for one workflow log entry of an HTML item: its state, comment, approval flag,
 * author and creation time.
 */
using System;

namespace DotNetNuke.Modules.HtmlPro
{
    public class HtmlTextLogInfo
    {
        public int ItemID { get; set; }

        public int StateID { get; set; }

        public string StateName { get; set; }

        public string Comment { get; set; }

        public bool Approved { get; set; }

        public int CreatedByUserID { get; set; }

        public string DisplayName { get; set; }

        public DateTime CreatedOnDate { get; set; }
    }
}
