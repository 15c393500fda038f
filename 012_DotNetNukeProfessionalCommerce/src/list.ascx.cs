/*
 * Discounts list control built on CommerceControlPanelBase; Page_Load is empty, so the class
 * defines no page logic of its own.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using PortalSecurity = DotNetNuke.Security.PortalSecurity;


namespace DotNetNuke.Professional.Commerce
{
    public class admin_discounts_list : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        protected void Page_Load(object sender, System.EventArgs e)
        { }
    }
}
