/*
 * Code-behind for the control panel's customer list; its load handler is empty, so any output
 * comes from the markup and the base class.
 */
using System;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;

using DotNetNuke.Security;
using DotNetNuke.Services.Localization;
using DotNetNuke.Professional.Commerce.Utilities;
namespace DotNetNuke.Professional.Commerce
{
	public class admin_customers_list: CommerceControlPanelBase
	{
		
		#region " Page Events "
		protected void Page_Load(object sender, EventArgs e)
		{
		}
		#endregion
	}
}
