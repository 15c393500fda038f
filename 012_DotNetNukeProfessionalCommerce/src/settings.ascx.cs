/*
 * Renders the store settings editor. It builds HTML option lists, radio-button attributes, a
 * payment checkbox table and a block of JavaScript from the current Settings, the portal's roles,
 * the module's templates and the theme folders. Page_Load runs all of it: the bind helpers fill
 * public strings and the payment literal, and BindRoles and LoadForm add variable declarations to
 * sScripts. Only after those steps does Page_Load append the serialized settings and icon URLs and
 * wrap the collected text in one script element, so the call order decides what ends up inside the
 * tag. A store with no sender address gets the portal's email saved as its FromEmail setting.
 */
#region Using Directives

using System;
using System.Collections.Generic;
using System.Data;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Icons;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Security.Roles;
using DotNetNuke.Professional.Commerce;
using DotNetNuke.Professional.Commerce.Templates;
using DotNetNuke.Professional.Commerce.Utilities;

#endregion

namespace DotNetNuke.Professional.Commerce
{

    /// <summary>
    /// The admin_settings UserControl enables an Administrator to edit the store settings
    /// </summary>
    public class admin_settings : CommerceControlPanelBase
    {
        #region Controls

        protected UserControl plOrderNumber;
        protected UserControl plFromEmail;
        protected UserControl plCollectTax;
        protected UserControl plCollectShip;
        protected Literal litPaymentOptions;
        protected Literal litOrderStatus;

        #endregion

        #region Variables 

        /// <summary>
        /// Collects bare JavaScript statements during Page_Load, and the last step of Page_Load
        /// wraps them in a script element.
        /// </summary>
        public string sScripts = string.Empty;
        /// <summary>
        /// Attribute text placed into the yes/no radio inputs. The No option starts checked, and
        /// LoadForm moves the check to Yes when the matching setting is true.
        /// </summary>
        public string TaxYesSelected = "";
        public string TaxNoSelected = " checked=checked";
        public string ShipYesSelected = "";
        public string ShipNoSelected = " checked=checked";
        public string sIonKey = "";
        /// <summary>
        /// Option markup built by BindThemes, BindSalesReps and BindTemplates.
        /// </summary>
        public string ThemeOptions = string.Empty;
        public string SalesReps = string.Empty;
        public string EmailTemplates = string.Empty;
        #endregion

        #region Event Handlers

        protected void Page_Load(object sender, EventArgs e)
        {
            this.sIonKey = string.Empty;

            // BindRoles and LoadForm append to sScripts, so they must run before sScripts is
            // wrapped at the end of this method.
            this.BindSalesReps();
            this.BindRoles();
            this.BindThemes();
            this.LoadForm();

            // A store with no sender address gets the portal's email stored as its FromEmail
            // setting.
            if (string.IsNullOrEmpty(Settings.FromEmail))
            {
                CommerceSettingsController.Update("FromEmail", PortalSettings.Email, this.PortalId, -1);
            }

            sScripts += "var settings = " + Professional.Commerce.Utilities.JSON.ConvertFromObjectToJSON(Settings) + ";";
            sScripts += "var editIcon = '" + IconController.IconURL("edit") + "';";
            sScripts += "var deleteIcon = '" + IconController.IconURL("delete") + "';";
            // Wraps everything appended so far, including the role arrays and currNotifyRoles from
            // earlier steps. Text added to sScripts after this line would fall outside the script
            // element.
            this.sScripts = "<script type=\"text/javascript\">" + sScripts + "</script>";
        }
        #endregion

        #region Private methods

        private void LoadForm()
        {
            // Passes the stored notify-role list to the page script as a single-quoted string.
            this.sScripts += "var currNotifyRoles = '" + Settings.AdminNotifyRoles + "';";

            if (Settings.CollectTax)
            {
                this.TaxYesSelected = " checked=checked";
                this.TaxNoSelected = "";
            }

            if (Settings.CollectShipping)
            {
                this.ShipYesSelected = " checked=checked";
                this.ShipNoSelected = "";
            }


            this.BindTemplates();

            // The checkboxes read Settings.PaymentOptions through IsChecked, while the hidden
            // field gets this argument; here both hold the same value.
            this.BuildPaymentOptions(Settings.PaymentOptions);
       
        }

        private void BindSalesReps()
        {
            RoleController rc = new RoleController();
            // The -1 entry is the placeholder. Each portal role follows, using its name as both
            // value and text, and the role whose name equals Settings.SalesReps is preselected.
            this.SalesReps = "<option value=\"-1\">[RESX:PleaseSelect]</option>";

            foreach (DotNetNuke.Security.Roles.RoleInfo ri in rc.GetPortalRoles(PortalId))
            {
                if (this.Settings.SalesReps == ri.RoleName)
                {
                    this.SalesReps += "<option value=\"" + ri.RoleName + "\" selected=\"selected\">" + ri.RoleName + "</option>";
                }
                else
                {
                    this.SalesReps += "<option value=\"" + ri.RoleName + "\">" + ri.RoleName + "</option>";
                }
            }
        }

        /// <summary>
        /// Builds a fixed table of eight payment checkboxes, each calling paySelect on click and
        /// each checked when IsChecked finds its value in the stored options. The checkbox value is
        /// the token matched, not the label, so bank transfer and purchase order are matched as
        /// "Bank Transfer" and "PO". The hidden opt_PaymentOptions field starts out holding
        /// PayOptions.
        /// </summary>
        private void BuildPaymentOptions(string PayOptions)
        {
            System.Text.StringBuilder PayControls = new System.Text.StringBuilder();
            PayControls.Append("<table cellpadding=0 cellspacing=0>");

            PayControls.Append("<tr><td class=\"amcpnormal\">Visa</td><td><input type=\"checkbox\" id=\"pmVisa\" value=\"Visa\" " + this.IsChecked("Visa") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">MasterCard</td><td><input type=\"checkbox\" id=\"pmMC\" value=\"MasterCard\" " + this.IsChecked("MasterCard") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">American Express</td><td><input type=\"checkbox\" id=\"pmAMEX\" value=\"American Express\" " + this.IsChecked("American Express") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">Discover</td><td><input type=\"checkbox\" id=\"pmDisc\" value=\"Discover\" " + this.IsChecked("Discover") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">PayPal</td><td><input type=\"checkbox\" id=\"pmPayPal\" value=\"PayPal\" " + this.IsChecked("PayPal") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">[RESX:BankTransfer]</td><td><input type=\"checkbox\" id=\"pmTransfer\" value=\"Bank Transfer\" " + this.IsChecked("Bank Transfer") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">[RESX:Other]</td><td><input type=\"checkbox\" id=\"pmOther\" value=\"Other\" " + this.IsChecked("Other") + " onclick=\"paySelect(this);\"></td></tr>");
            PayControls.Append("<tr><td class=\"amcpnormal\">[RESX:PurchaseOrder]</td><td><input type=\"checkbox\" id=\"pmPO\" value=\"PO\" " + this.IsChecked("PO") + " onclick=\"paySelect(this);\"></td></tr>");

            PayControls.Append("</table>");
            PayControls.Append("<input type=\"hidden\" id=\"opt_PaymentOptions\" name=\"opt_PaymentOptions\" value=\"" + PayOptions + "\" />");
            this.litPaymentOptions.Text = PayControls.ToString();
        }

        /// <summary>
        /// Lists the module's templates by TemplateId after a -1 "do not send" entry. No option is
        /// marked selected here.
        /// </summary>
        private void BindTemplates()
        {
            TemplateController tc = new TemplateController();
            System.Collections.ArrayList ti = tc.Template_ArrayList(this.PortalId, this.ModuleId);
            this.EmailTemplates = "<option value=\"-1\">[RESX:DoNotSend]</option>";

            foreach (TemplateInfo t in ti)
            {
                this.EmailTemplates += "<option value=\"" + t.TemplateId + "\">" + t.Title + "</option>";
            }
        }   

        /// <summary>
        /// Substring test against Settings.PaymentOptions. With "Visa,PayPal" stored, "Visa" and
        /// "PayPal" return " checked=true " and "MasterCard" returns an empty string.
        /// </summary>
        private string IsChecked(string paymentType)
        {
            return (Settings.PaymentOptions.IndexOf(paymentType) >= 0) ? " checked=true " : string.Empty;

        }

      

        /// <summary>
        /// Fills a DropDownList with one item per value of enumType, showing the member name and
        /// using its integer value as the item value. For an enum with Pending = 1 and Paid = 2,
        /// the items are ("Pending","1") and ("Paid","2"). Existing items are cleared first, and
        /// addEmptyValue puts a blank item with value -1 at the top.
        /// </summary>
        public static void PopulateDropdownlistFromEnum(DropDownList pDDL, System.Type enumType, string pColValue,bool addEmptyValue)
        {
            pDDL.Items.Clear();
            System.Array arrEnums = System.Enum.GetValues(enumType);

            if (addEmptyValue)
                pDDL.Items.Add(new ListItem("", "-1"));

            for (int i = 0; i <= arrEnums.Length - 1; i++)
            {
                int enumInt = Convert.ToInt32(System.Enum.Parse(enumType, arrEnums.GetValue(i).ToString()));
                string enumName = Convert.ToString(System.Enum.Parse(enumType, arrEnums.GetValue(i).ToString()));
                pDDL.Items.Add(new ListItem(enumName, enumInt.ToString()));
            }

            if (!string.IsNullOrEmpty(pColValue))
                pDDL.SelectedValue = System.Enum.Parse(enumType, pColValue).ToString();

        }

        private void BindThemes()
        {

            // Each subfolder of the themes folder is one theme. The folder must exist, since
            // GetDirectories throws when it doesn't.
            System.IO.DirectoryInfo di = new System.IO.DirectoryInfo(Server.MapPath("~/DesktopModules/DrameTra/Commerce/themes"));

            System.IO.DirectoryInfo[] directories = di.GetDirectories();
            foreach (System.IO.DirectoryInfo d in directories)
            {
                // A folder named exactly like Settings.Theme, compared ordinally and
                // case-sensitively, is preselected.
                if (d.Name == this.Settings.Theme)
                {
                    ThemeOptions += "<option value=\"" + d.Name + "\" selected=\"selected\">" + d.Name + "</option>";
                   
                }
                else
                {
                    ThemeOptions += "<option value=\"" + d.Name + "\">" + d.Name + "</option>";
                }

            }
        }

       

        #region Json Methods

        /// <summary>
        /// Writes two JavaScript arrays of itemId/itemName objects into sScripts. saferoles leaves
        /// out the portal's administrator role and allroles holds every role. With roles
        /// Administrators (id 0, the admin role) and Registered Users (id 1), saferoles gets only
        /// the Registered Users entry and allroles gets both.
        /// </summary>
        public void BindRoles()
        {
            RoleController roleController = new RoleController();

            var sbSaferRoles = new System.Text.StringBuilder();
            var sbPublicRoles = new System.Text.StringBuilder();
            var count = 0;

            foreach (DotNetNuke.Security.Roles.RoleInfo ri in roleController.GetPortalRoles( PortalId))
            {
              
                // Only the administrator role is filtered out, and it is matched by id rather than
                // by name.
                if (ri.RoleID != PortalSettings.AdministratorRoleId)
                {
                    sbSaferRoles.Append("{");
                    sbSaferRoles.Append(Professional.Commerce.Utilities.JSON.Pair("itemId", ri.RoleID.ToString()));
                    sbSaferRoles.Append(",");
                    sbSaferRoles.Append(Professional.Commerce.Utilities.JSON.Pair("itemName", ri.RoleName));
                    sbSaferRoles.Append("},");
                }


                sbPublicRoles.Append("{");
                sbPublicRoles.Append(Professional.Commerce.Utilities.JSON.Pair("itemId", ri.RoleID.ToString()));
                sbPublicRoles.Append(",");
                sbPublicRoles.Append(Professional.Commerce.Utilities.JSON.Pair("itemName", ri.RoleName));
                sbPublicRoles.Append("},");
                // count tracks every role, so it shows whether any entry was written to allroles.
                count++;

            }
            // Each entry ends in "},", so removing the last character drops the trailing comma.
            // With no roles, both arrays stay empty and render as [].
            if (count > 0)
            {
                sbSaferRoles.Remove(sbSaferRoles.Length - 1, 1);
                sbPublicRoles.Remove(sbPublicRoles.Length - 1, 1);
            }
            sbSaferRoles.Insert(0, "var saferoles = [");
            sbSaferRoles.Append("];");
            sbPublicRoles.Insert(0, "var allroles = [");
            sbPublicRoles.Append("];");

            this.sScripts += sbSaferRoles.ToString() + sbPublicRoles.ToString();

        }

        #endregion


        #endregion

        
    }
}
