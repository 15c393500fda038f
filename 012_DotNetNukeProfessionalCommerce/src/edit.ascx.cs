/*
 * Handles a discount edit screen and the form posts it sends. Page_Load first loads the discount
 * named by Params, or a blank one, into JavaScript variables, then dispatches on the form's
 * action. save validates and stores the discount and answers with JSON, while restrictsave and
 * restrictdelete add or remove one restriction. Restrictions come in three kinds: 1 for products
 * the discount applies to, 2 for required products with a qualifying date range, and 3 for
 * required roles; the same codes appear in the restricts array and in both posts. Finally it
 * builds product and role option lists and writes the script block.
 */
using System;
using System.Web;
using System.Web.UI.WebControls;
using System.Collections.Generic;
using System.Data;
using System.Collections;

using DotNetNuke.Web.UI;
using DotNetNuke.Security;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;

using System.Threading;

using DotNetNuke.Entities.Portals;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class admin_discounts_edit : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        public string products = string.Empty;
        public string roles = string.Empty;
        /// <summary>
        /// Collects the discount, restricts and deleteIcon declarations that Page_Load writes into
        /// litScripts at the end.
        /// </summary>
        private string sScripts = string.Empty;
        public string formatSample = string.Empty;

        public DiscountInfo Discount;

        protected Literal litScripts;

        protected void Page_Load(object sender, System.EventArgs e)
        {
            formatSample = Format.FormatMoney((decimal)123456789.00, Settings.Currency, false);
            
            // Params holds an integer discount id, and Int32.Parse throws on anything else.
            if (!string.IsNullOrEmpty(Params))
                LoadDiscount(Int32.Parse(Params));
            else
            {
                Discount = new DiscountInfo();
                sScripts += "var discount = " + JSON.ConvertFromObjectToJSON(Discount, Settings.Currency) + ";";
            }

            // Actions run after LoadDiscount, so for restriction posts the restricts script was
            // read before the change; only SaveDiscount ends the response.
            if (Request.Form["action"] != null)
            {
                if (Request.Form["action"] == "save")
                    SaveDiscount();
                if (Request.Form["action"] == "restrictsave")
                    AddRestriction();
                if (Request.Form["action"] == "restrictdelete")
                    DeleteRestriction();
            }

            ProductController obj = new ProductController();

            foreach (ProductInfo product in obj.Product_List(PortalId, ModuleId, true))
            {
                // Only products that are neither deleted nor inactive are offered, and names are
                // URL-decoded before HTML-encoding for display.
                if (!product.Deleted)
                {
                    if (product.Active)
                        products += "<option value=\"" + product.ProductId + "\">" + HttpUtility.HtmlEncode(HttpUtility.UrlDecode(product.ProductName)) + "</option>";
                }
            }

            RoleController objRoles = new RoleController();
            foreach (RoleInfo role in objRoles.GetPortalRoles(PortalId))
            {
                roles += "<option value=\"" + role.RoleID + "\">" + HttpUtility.HtmlEncode(role.RoleName) + "</option>";
            }

            litScripts.Text = "<script type=\"text/javascript\">" + sScripts + "</script>";
        }

        private void LoadDiscount(int discountId)
        {
            DiscountController obj = new DiscountController();
            Discount = obj.Discount_Get(discountId, PortalId, ModuleId);

            // Unlike the save reply, this serialization passes dateFormat.
            sScripts += "var discount = " + JSON.ConvertFromObjectToJSON(Discount, Settings.Currency, dateFormat) + ";";

            // build restricts
            sScripts += "var restricts =[";
            // Role restrictions (rtype 3) use the RoleId as objectid.
            using (IDataReader dr = DataProvider.Instance().Discount_ListReqRoles(Discount.DiscountId))
            {
                while (dr.Read())
                {
                    sScripts += "{";
                    sScripts += JSON.Pair("rtype", "3") + ",";
                    sScripts += JSON.Pair("objectname", dr["RoleName"].ToString()) + ",";
                    sScripts += JSON.Pair("objectid", dr["RoleId"].ToString());
                    sScripts += "},";
                }
                dr.Close();
            }
            // Products the discount applies to (rtype 1) use ProductId, the key DeleteRestriction
            // case 1 parses as a Guid.
            using (IDataReader dr = DataProvider.Instance().Discount_ListProducts(Discount.DiscountId))
            {
                while (dr.Read())
                {
                    sScripts += "{";
                    sScripts += JSON.Pair("rtype", "1") + ",";
                    sScripts += JSON.Pair("objectname", dr["ProductName"].ToString()) + ",";
                    sScripts += JSON.Pair("objectid", dr["ProductId"].ToString());
                    sScripts += "},";
                }
                dr.Close();
            }
            // Required products (rtype 2) use the restriction row's RestrictId rather than the
            // product id, and add a daterange of start and end joined by a hyphen.
            using (IDataReader dr = DataProvider.Instance().Discount_ListReqProducts(Discount.DiscountId))
            {
                while (dr.Read())
                {
                    sScripts += "{";
                    sScripts += JSON.Pair("rtype", "2") + ",";
                    sScripts += JSON.Pair("objectname", dr["ProductName"].ToString()) + ",";
                    sScripts += JSON.Pair("objectid", dr["RestrictId"].ToString()) + ",";
                    sScripts += JSON.Pair("daterange", dr["QualifyStartDate"].ToString() + "-" + dr["QualifyEndDate"].ToString());
                    sScripts += "},";
                }
                dr.Close();
            }
            // Every entry ends in a comma; with no rows the script ends in "[" and nothing is
            // removed, which gives an empty array.
            if (sScripts.EndsWith(","))
                sScripts = sScripts.Remove(sScripts.Length - 1); // remove the last , in the list

            sScripts += "];";

            sScripts += "var deleteIcon = '" + DotNetNuke.Entities.Icons.IconController.IconURL("delete") + "';";
        }

        /// <summary>
        /// The restrictid field is "type|key". For example "2|7" deletes required-product
        /// restriction 7, "3|4" deletes required role 4, and "1|" followed by a GUID deletes that
        /// product entry.
        /// </summary>
        private void DeleteRestriction()
        {
            string restrictId = Request.Form["restrictid"];
            Guid guid;
            string guidStr;
            int restrictType = Convert.ToInt16(restrictId.Split(Convert.ToChar("|"))[0]);
            string restrictKey = restrictId.Split(Convert.ToChar("|"))[1];

            int discountId = Int32.Parse(Request.Form["DiscountId"]);
            DiscountInfo owner = new DiscountController().Discount_Get(discountId, PortalId, ModuleId);
            // Guard: a discount id not found for this portal and module, or belonging to another
            // portal, is ignored silently.
            if (owner == null || owner.PortalId != PortalId)
                return;

            int iTemp;
            int iRestrictId;

            switch (restrictType)
            {
                case 1: // remove product STYLE discount
                    guidStr = restrictKey;
                    guid = new Guid(guidStr);
                    DataProvider.Instance().Discount_DeleteProduct(discountId, guid);
                    break;

                case 2: // remove required product
                    iTemp = Convert.ToInt16(restrictKey);
                    iRestrictId = iTemp;
                    DataProvider.Instance().Discount_DeleteReqProduct(discountId, iRestrictId);
                    break;

                case 3: // remove required role
                    iTemp = Int32.Parse(restrictKey);
                    iRestrictId = iTemp;
                    DataProvider.Instance().Discount_DeleteReqRoles(discountId, iRestrictId);
                    break;

                // Unknown restriction types do nothing.
                default:
                    break;
            }
        }

        /// <summary>
        /// Reads restricttype and then only the fields that type needs: productid for 1, productid
        /// plus qualstart and qualend for 2, and roleid for 3. The same ownership guard as in
        /// DeleteRestriction applies.
        /// </summary>
        private void AddRestriction()
        {
            int restrictType = Int32.Parse(Request.Form["restricttype"]);
            int discountId = Int32.Parse(Request.Form["DiscountId"]);
            DiscountInfo owner = new DiscountController().Discount_Get(discountId, PortalId, ModuleId);
            if (owner == null || owner.PortalId != PortalId)
                return;

            Guid productId;
            Int32 roleId;
            DateTime qualStart;
            DateTime qualEnd;

            switch (restrictType)
            {
                case 1: // add product STYLE discount 
                    productId = new Guid(Request.Form["productid"].ToString());
                    DataProvider.Instance().Discount_AddProduct(discountId, productId, PortalId, ModuleId);
                    break;

                case 2: // add required product
                    productId = new Guid(Request.Form["productid"].ToString());
                    // DateTime.Parse uses the current culture and throws on text it cannot read.
                    qualStart = DateTime.Parse(Request.Form["qualstart"]);
                    qualEnd = DateTime.Parse(Request.Form["qualend"]);

                    DataProvider.Instance().Discount_AddReqProduct(discountId, productId, qualStart, qualEnd);
                    break;

                case 3: // add required role
                    roleId = Int32.Parse(Request.Form["roleid"]);
                    DataProvider.Instance().Discount_AddReqRoles(discountId, roleId);
                    break;

                default:
                    break;
            }
        }

        /// <summary>
        /// Validates and saves the discount, then writes either the stored discount as JSON or a
        /// hashtable of field errors, and ends the request either way.
        /// </summary>
        private void SaveDiscount()
        {
            int id = -1;

            DiscountController obj = new DiscountController();
            DiscountInfo info = null;

            Hashtable hashErrors = new Hashtable();

            // get discount id
            if (Request.Form["DiscountId"] != null)
            {
                id = Int32.Parse(Request.Form["DiscountId"]);
                // Both a missing id and 0 map to -1, the marker for a new discount.
                if (id == 0)
                    id = -1;
            }
            else
                id = -1;


            if (id == -1)
            {
                info = new DiscountInfo();
                info = (DiscountInfo)FillObjectFromRequest(info, Settings.Currency);
                info.DiscountId = -1;
            }
            else
            {
                info = obj.Discount_Get(id, PortalId, ModuleId);
                info = (DiscountInfo)FillObjectFromRequest(info, Settings.Currency);
            }

            bool validInsert = true;

            info.Description = Request.Form["Description"];
            info.DiscountCode = Request.Form["DiscountCode"];

            // An empty start date becomes noon on 1 January 1900 and an empty end date becomes
            // DateTime.MaxValue, so an omitted bound leaves that side open; given dates are
            // URL-decoded and parsed in the current culture.
            if (Request.Form["StartDate"] == string.Empty)
                info.StartDate = new DateTime(1900, 1, 1, 12, 00, 00);
            else
                info.StartDate = DateTime.Parse(HttpUtility.UrlDecode(Request.Form["StartDate"]), Thread.CurrentThread.CurrentCulture);

            if (Request.Form["EndDate"] == string.Empty)
                info.EndDate = DateTime.MaxValue;
            else
                info.EndDate = DateTime.Parse(HttpUtility.UrlDecode(Request.Form["EndDate"]), Thread.CurrentThread.CurrentCulture);


            // Code uniqueness: saving a new discount (id -1) with a code already held by discount
            // 5 fails, while resaving discount 5 with its own code passes.
            DiscountInfo temp = obj.Discount_GetByCode(info.DiscountCode, PortalId, ModuleId);
            if (temp != null)
            {
                if (temp.DiscountId != info.DiscountId)
                {
                    validInsert = false;
                    hashErrors.Add("DiscountCode", GetSharedResource("[RESX:Discount:Error:CodeAlreadyExists]"));
                }
            }

            if (string.IsNullOrEmpty(info.Description))
            {
                validInsert = false;
                hashErrors.Add("Description", GetSharedResource("[RESX:Discount:Error:DescriptionRequired]"));
            }
            // A discount needs a nonzero percent or amount, so both zero is rejected.
            if (info.DiscountPercent == 0 && info.DiscountAmount == 0)
            {
                validInsert = false;
                hashErrors.Add("DiscountPercent", GetSharedResource("[RESX:Discount:Error:InvalidDiscountAmount]"));
            }

            if (validInsert)
            {
                info.PortalId = PortalId;
                info.ModuleId = ModuleId;
                // Discount_Save returns the id, which is used to reload the stored record for the
                // reply.
                id = obj.Discount_Save(info);

                Discount = obj.Discount_Get(id, PortalId, ModuleId);
                Params = Discount.DiscountId.ToString();

                Response.Clear();
                Response.Write(JSON.ConvertFromObjectToJSON(Discount, Settings.Currency));
                Response.End();
            }
            else
            {
                // Error keys name the failing fields, and the errors flag lets the client tell
                // this reply apart from a saved discount.
                hashErrors.Add("errors", true);

                Response.Clear();
                Response.Write(JSON.HashtableToJSON(hashErrors));
                Response.End();
            }
        }
    }
}
