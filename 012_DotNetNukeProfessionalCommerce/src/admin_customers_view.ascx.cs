/*
 * Shows one customer's details in the control panel. When Params holds a number, Page_Load treats
 * it as a user ID and loads that portal user. It then stores the membership creation date in
 * MemberSince and binds the customer's roles and orders to two repeaters. Nothing is loaded or
 * bound when Params is empty or not numeric.
 */
using System;
using System.Data;
using System.Globalization;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Users;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Security.Roles;

namespace DotNetNuke.Professional.Commerce
{
	public partial class admin_customers_view : CommerceControlPanelBase
	{
        public UserInfo Customer;
        protected System.Web.UI.WebControls.Repeater rptOrders;
        protected System.Web.UI.WebControls.Repeater rptRoles;
		
		#region " Page Events "
		protected void Page_Load(object sender, EventArgs e)
		{
		    if (!String.IsNullOrEmpty(Params))
		    {
                if (Utilities.Common.IsNumeric(Params))
                {
                    var oC = new DotNetNuke.Entities.Users.UserController();

                    Customer = oC.GetUser(PortalId, Convert.ToInt32(Params));
                    MemberSince = Customer.Membership.CreatedDate.ToShortDateString();

                    BindUserRoles(Customer.Username);

                    BindOrders(Customer.UserID);

                }
            }
		}
		#endregion
    }

    #region " Page Extensions "
    public partial class admin_customers_view
    {
        public string MemberSince = string.Empty;

        private void BindOrders(int UserId)
        {
            IDataReader dr = Data.DataProvider.Instance().Orders_ListByCustomer(ModuleId, PortalId, 0, 200, "DESC", "PurchaseDate", UserId, -1);
            try
            {
                // Only the second result set reaches the repeater: Read steps past the first set's
                // first row, and NextResult moves the reader on to the order rows.
                dr.Read();
                dr.NextResult(); // is result #2
                rptOrders.DataSource = dr;
                rptOrders.DataBind();
            }
            finally
            {
                dr.Close();
                dr.Dispose();
            }
        }

        private void BindUserRoles(string Username)
        {
            RoleController objRoles = new RoleController();
            System.Collections.ArrayList arrRoles = new System.Collections.ArrayList();

            // Copies each UserRoleInfo for this username into an ArrayList that then backs the
            // roles repeater.
            foreach (UserRoleInfo oU in objRoles.GetUserRolesByUsername(PortalId, Username, string.Empty))
            {
                arrRoles.Add(oU);
            }

            rptRoles.DataSource = arrRoles;
            rptRoles.DataBind();
        }
        
        public string FormatDate(string tmpDate)
        {
            //change it to look like the SR datetime format
           
			try
			{
                // The ParseExact result is discarded. The call only checks that the formatted date
                // matches Settings.DateFormat under en-US rules; a mismatch throws into the catch,
                // which returns an empty string.
                DateTime.ParseExact(FormatDateTime(Convert.ToDateTime(tmpDate), true), Settings.DateFormat, new CultureInfo("en-US", false));
                // A value equal to DateTime.MinValue is shown as an empty string rather than
                // formatted.
                if (Convert.ToDateTime(tmpDate) == DateTime.MinValue)
                {
                    return string.Empty; ;
                }
                return FormatDateTime(Convert.ToDateTime(tmpDate), true);
			}
			catch
			{
				return string.Empty;
			}
        }
	}
    #endregion
}
