/*
 * Orders list control on the shared commerce control-panel base; its empty Page_Load adds no
 * behavior of its own.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Professional.Commerce
{
    public class admin_orders_list : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        protected void Page_Load(object sender, System.EventArgs e)
        { }
    }
}
