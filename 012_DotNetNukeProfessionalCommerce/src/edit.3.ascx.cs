/*
 * Serves a product edit screen in two modes. A post with action=save runs SaveProduct, which
 * writes the product's JSON straight to the response and ends the request, so the rest of
 * Page_Load only runs for normal page views. Otherwise Page_Load builds option lists for product
 * groups and e-mail templates and appends JavaScript variables for roles and the product to
 * sScripts. It then writes them into litScripts as one script tag. Every sScripts append has to
 * happen before litScripts.Text is set.
 */
using System;
using System.Text;
using System.Web;
using System.Collections;
using System.Collections.Generic;
using System.Web.UI.WebControls;

using DotNetNuke.Web.UI;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;


using DotNetNuke.Entities.Portals;
using DotNetNuke.UI.WebControls;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Professional.Commerce.Payments;
using DotNetNuke.Entities.Users;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Professional.Commerce.Templates;
using DotNetNuke.Entities.Modules;
using System.Web.UI;
using DotNetNuke.Entities.Icons;

namespace DotNetNuke.Professional.Commerce
{
    public class admin_products_edit : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        public string sCustomAction = "";
        public string sLanguage = "en-US";
        /// <summary>
        /// Accumulates JavaScript declarations (saferoles, allroles, product) that Page_Load emits
        /// in a single script block.
        /// </summary>
        private string sScripts = string.Empty;
        public ProductInfo Product;
        public string Instructions = string.Empty;
        public string InstructEnabled = string.Empty;
        public string sProductId = string.Empty;
        public string ProductGroups = string.Empty;
        public string EmailTemplates = string.Empty;
        public string AddIcon = string.Empty;
        public bool SupportsARB;
        public string formatSample = string.Empty;

        protected System.Web.UI.WebControls.Literal litScripts;

        protected void Page_Load(object sender, System.EventArgs e)
        {
            if (Request.Form["action"] != null)
            {
                // Response.End inside SaveProduct ends the request, so a save post never reaches
                // the rendering steps below.
                if (Request.Form["action"] == "save")
                    SaveProduct();
            }

            if (Request.QueryString["language"] != null)
            {
                // The query-string language is HTML-encoded before it is kept, since it comes from
                // the client; without it the user's preferred locale is used.
                sLanguage = HttpUtility.HtmlEncode(Request.QueryString["language"]);
            }
            else
            {
                sLanguage = UserInfo.Profile.PreferredLocale;
            }

            // A fixed amount formatted with the configured currency gives the page a sample of the
            // money format.
            formatSample = Format.FormatMoney((decimal)123456789.00, Settings.Currency, false);
            
            PaymentProvider provider = PaymentProvider.Instance(Settings.PaymentAssembly, Settings.PaymentClass);
            SupportsARB = provider.SupportsARB;

            AddIcon = IconController.IconURL("add");

            BindGroups();
            BindRoles();
            BindTemplates();

            // Either branch leaves Product set and appends a product variable, which sProductId
            // below reads; a new product gets a default ProductInfo.
            if (!string.IsNullOrEmpty(Params))
                LoadProduct(new Guid(Params));
            else
            {
                Product = new ProductInfo();
                sScripts += "var product = " + JSON.ConvertFromObjectToJSON(Product, Settings.Currency) + ";";
            }

            litScripts.Text = "<script type=\"text/javascript\">" + sScripts + "</script>";

            sProductId = Product.ProductId.ToString();
        }

        public void SaveProduct()
        {
            Guid id;
            id = new Guid();

            ProductController obj = new ProductController();
            ProductInfo info = null;

            // A missing ProductId field means a new product, which gets a freshly generated Guid
            // after the request values are copied in.
            if (Request.Form["ProductId"] != null)
                id = new Guid(Request.Form["ProductId"]);
            else
                id = Guid.Empty;

            if (id == Guid.Empty)
            {
                info = new ProductInfo();
                info = (ProductInfo)FillObjectFromRequest(info, Settings.Currency);
                info.ProductId = Guid.NewGuid();
            }
            else
            {
                info = obj.Product_Get(PortalId, ModuleId, id);
                info = (ProductInfo)FillObjectFromRequest(info, Settings.Currency);
            }	
            info.PortalId = PortalId;
            info.ModuleId = ModuleId;

            bool validInsert = true;

            // SKU uniqueness check: if another product with a different ProductId already uses the
            // SKU held by info at this point, the save is refused; finding the same product is
            // allowed.
            ProductInfo temp = obj.Product_Get(PortalId, ModuleId, info.ProductSKU);
            if (temp != null)
            {
                if (temp.ProductId != info.ProductId)
                {
                    validInsert = false;
                }
            }

            // Name, description, instructions and SKU are set straight from the form after the
            // generic fill, and the SKU is URL-decoded.
            info.ProductName = Request.Form["ProductName"];

            if (string.IsNullOrEmpty(info.ProductName))
                validInsert = false;

            info.ProductDescription = Request.Form["ProductDescription"];
            info.PostOrderInstructions = Request.Form["PostOrderInstructions"];
            info.ProductSKU = HttpUtility.UrlDecode(Request.Form["ProductSKU"]);

            if (validInsert)
            {
                // Plain-text descriptions get their line breaks turned into <br /> so they display
                // as entered; for example "Red" + NewLine + "Large" becomes "Red<br />Large".
                // Descriptions that already contain HTML are left alone.
                if (!string.IsNullOrEmpty(info.ProductDescription) && info.ProductDescription.Contains(Environment.NewLine) == true && XSS.HasHTML(info.ProductDescription) == false)
                {
                    info.ProductDescription = info.ProductDescription.Replace(Environment.NewLine, "<br />");
                }

                obj.Product_Save(info);

                // Re-reading after the save returns the stored state rather than the submitted
                // one.
                info = obj.Product_Get(PortalId, ModuleId, info.ProductId);
                Product = info;
                Params = info.ProductId.ToString();
            }

            // The JSON reply is sent whether or not the save happened; on a refused save it
            // carries the unsaved values, with no separate error field.
            Response.Clear();
            Response.Write(JSON.ConvertFromObjectToJSON(info, Settings.Currency));
            Response.End();
        }

        /// <summary>
        /// Builds two JavaScript arrays of objects with itemId and itemName. saferoles leaves out
        /// the portal's administrator role and allroles has every portal role, so for roles
        /// Administrators and Registered, saferoles holds only Registered while allroles holds
        /// both.
        /// </summary>
        public void BindRoles()
        {
            RoleController objRoles = new RoleController();

            StringBuilder sbSafe = new StringBuilder();
            StringBuilder sbAll = new StringBuilder();
            int cnt = 0;

            string text;
            foreach (RoleInfo role in objRoles.GetPortalRoles(PortalId))
            {
                text = role.RoleName;

                // Names are HTML-encoded before they are placed into the JSON.
                text = HttpUtility.HtmlEncode(text);
                // every role except the administrator role is a safe role
                if (role.RoleID != PortalSettings.AdministratorRoleId)
                {
                    sbSafe.Append("{");
                    sbSafe.Append(JSON.Pair("itemId", role.RoleID.ToString()));
                    sbSafe.Append(",");
                    sbSafe.Append(JSON.Pair("itemName", text));
                    sbSafe.Append("},");
                }

                sbAll.Append("{");
                sbAll.Append(JSON.Pair("itemId", role.RoleID.ToString()));
                sbAll.Append(",");
                sbAll.Append(JSON.Pair("itemName", text));
                sbAll.Append("},");

                cnt += 1; // used to determine if any roles were found
            }
            // Each entry is written with a trailing comma, so the last one is trimmed once at
            // least one role was found; with no roles both arrays stay empty.
            if (cnt > 0)
            {
                sbSafe.Remove(sbSafe.Length - 1, 1); // remove last comma
                sbAll.Remove(sbAll.Length - 1, 1);
            }

            sbSafe.Insert(0, "var saferoles = [");
            sbSafe.Append("];");

            sbAll.Insert(0, "var allroles = [");
            sbAll.Append("];");

            sScripts += sbSafe.ToString() + sbAll.ToString();
        }

        private void BindGroups()
        {
            // Value -1 is the no-group choice, and its text is a resource token.
            ProductGroups = "<option value=\"-1\">[RESX:SelectProductGroup]</option>";

            ProductGroupController obj = new ProductGroupController();
            foreach (ProductGroupInfo group in obj.ProductGroups_List(PortalId, ModuleId))
            {
                ProductGroups += "<option value=\"" + group.ProductGroupId.ToString() + "\">" + HttpUtility.HtmlEncode(group.GroupName) + "</option>";
            }
        }

        private void LoadProduct(Guid ProductId)
        {
            ProductController obj = new ProductController();
            Product = obj.Product_Get(PortalId, ModuleId, ProductId);
            // The instructions are percent-encoded before serialization, so "Call us" becomes
            // "Call%20us" and the client receives them in escaped form. Only the in-memory Product
            // is changed.
            Product.PostOrderInstructions = Uri.EscapeDataString(Product.PostOrderInstructions);

            sScripts += "var product = " + JSON.ConvertFromObjectToJSON(Product, Settings.Currency) + ";";
        }

        private void BindTemplates()
        {
            // Value 0 selects the default template; every stored template follows, keyed by
            // TemplateId.
            EmailTemplates = "<option value=\"0\">[RESX:UseDefault]</option>";

            TemplateController templateCtrl = new TemplateController();
            ArrayList arrTemplates;

            arrTemplates = templateCtrl.Template_ArrayList(PortalId, ModuleId);

            foreach (TemplateInfo email in arrTemplates)
            {
                EmailTemplates += "<option value=\"" + email.TemplateId + "\">" + HttpUtility.HtmlEncode(email.Title) + "</option>";
            }
        }
    }
}
