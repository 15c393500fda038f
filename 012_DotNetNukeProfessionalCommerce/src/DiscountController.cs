/*
 * Reads and writes discount records through the shared DataProvider singleton and decides whether
 * a shopper qualifies for a discount. Single-record getters map one row onto DiscountInfo with
 * CBO.FillObject, while the list methods walk an IDataReader and build each object field by field.
 * Discount_Qualify is the main path: it loads the discount, checks its dates and usage limits,
 * then branches on the Restriction value. For the cart-based restrictions it finds a matching
 * temporary cart row and sends it back through OrderTemp_Add with the discount folded into its
 * subtotal. Outcomes are reported as integer codes rather than exceptions.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using DotNetNuke.Security;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Stateless: each method gets the provider through DataProvider.Instance(), so instances can
    /// be created freely, as Discount_Qualify does with ProductController.
    /// </summary>
    public class DiscountController
    {
        /// <summary>
        /// Passes every DiscountInfo field in the provider's argument order and returns the
        /// provider's scalar result as an int; the -1 start value is always overwritten, and
        /// Convert.ToInt32 turns a null result into 0.
        /// </summary>
        public int Discount_Save(DiscountInfo info)
        {
            int newDiscountId = -1;
            newDiscountId = Convert.ToInt32(DataProvider.Instance().Discount_Save(info.DiscountId, info.PortalId, info.ModuleId, info.StartDate, info.EndDate, info.Description, info.DiscountAmount, info.DiscountPercent, info.UserMaxUsage, info.TotalMaxUsage, info.TotalUsageCount, info.Active, info.Restriction, info.DiscountCode, info.DiscountCodeRequired));
            return newDiscountId;
        }

        /// <summary>
        /// CBO.FillObject maps the first row onto a new DiscountInfo and gives null when no row
        /// comes back, which is the case Discount_Qualify turns into a 0 result.
        /// </summary>
        public DiscountInfo Discount_Get(int DiscountId, int PortalId, int ModuleId)
        {
            return (DiscountInfo)CBO.FillObject(DataProvider.Instance().Discount_Get(DiscountId, PortalId, ModuleId), typeof(DiscountInfo));
        }

        public void Discount_Delete(int DiscountId, int PortalId, int ModuleId)
        {
            DataProvider.Instance().Discount_Delete(DiscountId, PortalId, ModuleId);
        }

        /// <summary>
        /// Returns a list of all of the restrictions associated with this discount.
        /// </summary>
        /// <param name="DiscountId"></param>
        /// <returns></returns>
        public List<DiscountRestrictionTypeInfo> Discount_GetRestrictions(int DiscountId)
        {
            List<DiscountRestrictionTypeInfo> li = new List<DiscountRestrictionTypeInfo>();

            // Rows from the three readers are appended in a fixed order: products the discount
            // applies to as type 1, required products as type 2, then required roles as type 3.
            using (IDataReader dr = DataProvider.Instance().Discount_ListProducts(DiscountId))
            {
                while (dr.Read())
                {
                    li.Add(FillDiscountRestrictInfo(dr, 1, "ProductName", "ProductId"));
                }
                dr.Close();
            }

            // Required-product rows also carry QualifyStartDate and QualifyEndDate, which
            // Discount_Qualify reads from this same reader, so FillDiscountRestrictInfo picks up
            // the dates for type 2 entries.
            using (IDataReader dr = DataProvider.Instance().Discount_ListReqProducts(DiscountId))
            {
                while (dr.Read())
                {
                    li.Add(FillDiscountRestrictInfo(dr, 2, "ProductName", "ProductId"));
                }
                dr.Close();
            }

            // Role rows use the RoleName and RoleId columns instead of the product columns, so the
            // caller names the columns for each reader.
            using (IDataReader dr = DataProvider.Instance().Discount_ListReqRoles(DiscountId))
            {
                while (dr.Read())
                {
                    li.Add(FillDiscountRestrictInfo(dr, 3, "RoleName", "RoleId"));
                }
                dr.Close();
            }

            return li;
        }

        /// <summary>
        /// The caller names the id and name columns, and both are stored as strings, so Guid
        /// product ids and int role ids share one field. Dates are read only when the reader's
        /// schema lists the column, which lets one filler serve readers with and without qualify
        /// dates. The schema table is queried again for every row, and a null date value makes
        /// DateTime.Parse throw.
        /// </summary>
        public DiscountRestrictionTypeInfo FillDiscountRestrictInfo(IDataReader r, int rtype, string objectName, string objectId)
        {
            DiscountRestrictionTypeInfo di = new DiscountRestrictionTypeInfo();
            di.restrictType = rtype;
            di.objectId = r[objectId].ToString();
            di.objectName = r[objectName].ToString();

            // for required products, we need to track the start/end dates
            if (r.GetSchemaTable().Select("ColumnName = 'QualifyStartDate'").Length > 0)
                di.startDate = DateTime.Parse(r["QualifyStartDate"].ToString());
            if (r.GetSchemaTable().Select("ColumnName = 'QualifyEndDate'").Length > 0)
                di.endDate = DateTime.Parse(r["QualifyEndDate"].ToString());

            return di;
        }

        /// <summary>
        /// Finds one discount matching the product, user and code, then fills two
        /// semicolon-terminated id lists. For example, applied products A and B give
        /// AppliesToProducts "A;B;". RequiresRoles keeps whatever FillObject mapped. The result is
        /// null when no discount matches.
        /// </summary>
        public DiscountInfo CheckForDiscount(Guid ProductId, int UserId, string DiscountCode)
        {
            DiscountInfo di = (DiscountInfo)CBO.FillObject(DataProvider.Instance().Discount_FindDiscount(ProductId, UserId, DiscountCode), typeof(DiscountInfo));

            if (di != null)
            {
                IDataReader dr = null;

                dr = DataProvider.Instance().Discount_ListProducts(di.DiscountId);
                // Reset before appending so the list holds only this reader's ids rather than any
                // value mapped from the first query.
                di.AppliesToProducts = string.Empty;
                while (dr.Read())
                {
                    di.AppliesToProducts += dr["ProductId"].ToString() + ";";
                }
                dr.Close();

                di.RequiresProducts = string.Empty;
                dr = DataProvider.Instance().Discount_ListReqProducts(di.DiscountId);
                while (dr.Read())
                {
                    di.RequiresProducts += dr["ProductId"].ToString() + ";";
                }
                dr.Close();


                return di;
            }

            return null;
        }

        /// <summary>
        /// Same row-to-object mapping as Discount_Get, keyed by code within the portal and module;
        /// the result is null when no row matches.
        /// </summary>
        public DiscountInfo Discount_GetByCode(string DiscountCode, int PortalId, int ModuleId)
        {
            return (DiscountInfo)CBO.FillObject(DataProvider.Instance().Discount_GetByCode(DiscountCode, PortalId, ModuleId), typeof(DiscountInfo));
        }

        /// <summary>
        /// Overload for callers with no product: Guid.Empty makes Product_Get return null without a
        /// query, so the product SKU and name become empty.
        /// </summary>
        public int Discount_Qualify(int DiscountId, int UserId, Guid ShopperId, int PortalId, int ModuleId)
        {
            // forward to the full method (with an empty ProductId)
            return Discount_Qualify(DiscountId, Guid.Empty, UserId, ShopperId, PortalId, ModuleId);
        }

        /// <summary>
        /// Qualifies a user to a discount.  This is used during shopping cart processing, and user registration.
        /// </summary>
        /// <param name="UserId"></param>
        /// <param name="DiscountId"></param>
        /// <returns>-1 if success; DiscountId: More than one product discount applied to a product</returns>
        /// <remarks>
        /// If Discount Quals, and is applied, it returns "-1" (0 really), which is "success".
        /// If the qualification fails, it returns a negative value indicating the reason for failure:
        /// "-2" = You do not qualify for this discount
        /// "-3" = This discount has already been applied to the shopping cart.  You cannot apply the same discount to a product more than once
        /// "-4" = This code applies to a product that is not in your shopping cart</remarks>
        public int Discount_Qualify(int DiscountId, Guid ProductId, int UserId, Guid ShopperId, int PortalId, int ModuleId)
        {
            // With Guid.Empty, Product_Get returns null before querying, and both strings fall
            // back to empty.
            ProductController cProd = new ProductController();
            ProductInfo pi = cProd.Product_Get(PortalId, ModuleId, ProductId);
            string productSku = pi != null ? pi.ProductSKU : string.Empty;
            string productName = pi != null ? pi.ProductName : string.Empty;

            IDataReader dr = null; // general purpose IDataReader
            // Shared across the nested loops of both cart branches: it is set when a cart row is
            // rewritten and is then used to stop the outer loop.
            bool isSuccess = false; // general purpose bool

            // first, get details on the discount being used
            DiscountInfo di = null;
            di = Discount_Get(DiscountId, PortalId, ModuleId);
            // A missing discount gives 0.
            if (di == null)
            {
                return 0;
            }

            // validate the dates
            TimeSpan ts;
            // The date checks compare whole days, and TimeSpan.Days truncates toward zero. For
            // example, a start 10 hours from now gives ts = -10h and Days = 0, so it passes; only
            // a start at least a full day ahead returns -2.
            ts = DateTime.Now.Subtract(di.StartDate);
            if (ts.Days < 0)
            {
                return -2; //Discount Start Date > Now                
            }

            // The same truncation applies here: an end date passed by less than a day still gives
            // Days = 0 and is accepted.
            if (di.EndDate.Subtract(DateTime.Now).Days < 0)
            {
                return -2; //Discount End Date < Now
            }

            // determine if max number of uses exceeded
            if ((di.TotalMaxUsage > 0) && (di.TotalUsageCount >= di.TotalMaxUsage))
            {
                return -2;
            }

            // determine if max number of uses exceeded
            if (UserId > 0)
            {
                int UserUsageCount = 0;
                UserUsageCount = DataProvider.Instance().Discount_UserUsageCount(UserId, DiscountId);
                if (UserUsageCount >= di.UserMaxUsage)
                {
                    return -2;
                }
            }

            // Restriction is cast to RestrictionType, and a value that matches no case falls
            // through to the final return 0.
            switch ((RestrictionType)di.Restriction)
            {
                // Succeeds only for a signed-in member of the discount's roles, then applies the
                // discount to the first cart row that matches one of its products. The result is
                // -1 when a row is rewritten and -3 when the row already carries this discount.
                // When no cart row matches, the unchanged DiscountId is returned. When the user or
                // role checks fail, the switch breaks and 0 is returned.
                case RestrictionType.MemberOfRole: // "user is member of role"
                    if (UserId > 0)
                    {
                        string DiscountRoles = string.Empty;
                        // The role string goes straight to PortalSecurity.IsInRoles, which checks
                        // the current user of the request.
                        DiscountRoles = OrderUtils.GetDiscountRoles(DiscountId, PortalId);

                        if (DiscountRoles != string.Empty)
                        {
                            bool IsMember = PortalSecurity.IsInRoles(DiscountRoles);

                            if (IsMember)
                            {
                                dr = DataProvider.Instance().Discount_ListProducts(DiscountId);
                                while (dr.Read())
                                {
                                    // The cart is queried again for every discount product, so the
                                    // worst case reads P discount products times C cart rows.
                                    IDataReader dr2 = DataProvider.Instance().OrderTemp_List(ShopperId);
                                    while (dr2.Read())
                                    {
                                        // Both sides are parsed to Guid so that differences in
                                        // string case or formatting do not prevent a match.
                                        if (new Guid(dr["ProductId"].ToString()) == new Guid(dr2["ProductId"].ToString()))
                                        {
                                            //A discount has already been applied to this product.  Don't allow two discounts (only-one-per-customer)

                                            if (Convert.ToInt32(dr2["DiscountId"].ToString()) == DiscountId)
                                            {
                                                // -3 marks a cart row that already carries this
                                                // discount; breaking here leaves the row unchanged
                                                // and also stops the outer loop.
                                                isSuccess = false;
                                                DiscountId = -3;
                                                break;
                                            }

                                            // update the OrderTemp row to add the discount to it.
                                            decimal SubTotal;
                                            decimal Discount;

                                            // The percent base is the row's stored SubTotal, but
                                            // the new SubTotal is recomputed as Qty times Price
                                            // minus the discount. For example, Qty 2, Price 10,
                                            // SubTotal 20 and 15 percent give Discount 3 and a new
                                            // SubTotal of 17. A positive fixed DiscountAmount wins
                                            // over a percent and is taken once per row, not per
                                            // unit.
                                            SubTotal = Convert.ToDecimal(dr2["SubTotal"].ToString());
                                            Discount = 0;
                                            if (di.DiscountAmount > 0)
                                            {
                                                Discount = di.DiscountAmount;
                                            }
                                            else if (di.DiscountPercent > 0)
                                            {
                                                Discount = SubTotal * (di.DiscountPercent / 100);
                                            }

                                            SubTotal = (Convert.ToInt32(dr2["Qty"].ToString())) * Convert.ToDecimal(dr2["Price"].ToString()) - Discount;

                                            // The row goes back through OrderTemp_Add with its
                                            // product, quantity and price, plus the new SubTotal,
                                            // Discount and the original DiscountId. ShopperId
                                            // serves as both the session string and the shopper
                                            // Guid, and the note is emptied.
                                            DataProvider.Instance().OrderTemp_Add(ShopperId.ToString(), UserId, new Guid(dr2["ProductId"].ToString()), Convert.ToInt32(dr2["Qty"]), Convert.ToDecimal(dr2["Price"]), SubTotal, Discount, DiscountId, string.Empty, ShopperId, dr2["ProductSku"].ToString(), dr2["ProductName"].ToString());

                                            // -1 is this branch's success value, returned below
                                            // once the loops exit.
                                            DiscountId = -1;
                                            isSuccess = true;
                                            break;
                                        }
                                    }
                                    dr2.Close();

                                    // Scanning stops after the first applied or duplicate match,
                                    // so at most one cart row gets the discount per call.
                                    if (isSuccess || DiscountId == -3)
                                    {
                                        break;
                                    }
                                }
                                dr.Close();

                                return DiscountId;
                            }
                        }
                    }
                    break;
                // Has no user check, so anonymous shoppers can use it. It uses the same scan and
                // pricing as the role branch, and the result is mapped to 0 for applied, -3 for
                // already applied and -4 when no cart row holds a discount product.
                case RestrictionType.Product: // "when specific product(s) are in shopping cart"
                    dr = DataProvider.Instance().Discount_ListProducts(DiscountId);
                    while (dr.Read())
                    {
                        IDataReader dr2 = DataProvider.Instance().OrderTemp_List(ShopperId);
                        while (dr2.Read())
                        {
                            if (new Guid(dr["ProductId"].ToString()) == new Guid(dr2["ProductId"].ToString()))
                            {
                                //A discount has already been applied to this product.  Don't allow two discounts (only-one-per-customer)

                                if (Convert.ToInt32(dr2["DiscountId"].ToString()) == DiscountId)
                                {
                                    isSuccess = false;
                                    DiscountId = -3;
                                    break;
                                }

                                // update the OrderTemp row to add the discount to it.
                                decimal SubTotal;
                                decimal Discount;

                                // Here the value is converted directly from the reader object
                                // rather than through its string form; the percent arithmetic that
                                // follows is the same.
                                SubTotal = Convert.ToDecimal(dr2["SubTotal"]);
                                Discount = 0;
                                if (di.DiscountAmount > 0)
                                {
                                    Discount = di.DiscountAmount;
                                }
                                else if (di.DiscountPercent > 0)
                                {
                                    Discount = SubTotal * (di.DiscountPercent / 100);
                                }

                                SubTotal = (Convert.ToInt32(dr2["Qty"].ToString())) * Convert.ToDecimal(dr2["Price"].ToString()) - Discount;

                                DataProvider.Instance().OrderTemp_Add(ShopperId.ToString(), UserId, new Guid(dr2["ProductId"].ToString()), Convert.ToInt32(dr2["Qty"]), Convert.ToDecimal(dr2["Price"]), SubTotal, Discount, DiscountId, string.Empty, ShopperId, dr2["ProductSku"].ToString(), dr2["ProductName"].ToString());

                                isSuccess = true;
                                break;
                            }
                        }
                        dr2.Close();

                        if (isSuccess || DiscountId == -3)
                        {
                            break;
                        }

                    }
                    dr.Close();

                    // isSuccess takes priority; -3 can only appear when a duplicate stopped the
                    // scan, and any other ending means no match.
                    if (isSuccess)
                    {
                        return 0;
                    }
                    else if (DiscountId == -3)
                    {
                        return -3;
                    }
                    else
                    {
                        return -4;
                    }
                // Only checks purchase history and modifies no cart row. It returns DiscountId
                // when the signed-in user has at least one order of any required product inside
                // that product's qualify window. Anonymous users, and users with no such order,
                // fall through to 0.
                case RestrictionType.ProductWithinDate: // "when specific product purchased within date range"
                    if (UserId > 0)
                    {
                        int TotalCount = 0;
                        dr = DataProvider.Instance().Discount_ListReqProducts(DiscountId);
                        while (dr.Read())
                        {
                            // TotalCount is overwritten for each product, so the break keeps the
                            // first positive count for the check after the loop.
                            TotalCount = DataProvider.Instance().Orders_GetHistoryCount(UserId, new Guid(dr["ProductId"].ToString()), Convert.ToDateTime(dr["QualifyStartDate"]), Convert.ToDateTime(dr["QualifyEndDate"]));
                            if (TotalCount > 0)
                            {
                                break;
                            }
                        }
                        dr.Close();

                        if (TotalCount > 0)
                        {
                            return DiscountId;
                        }
                    }
                    break;
                case RestrictionType.None: // "None"
                    // An unrestricted discount returns its own id without touching the cart.
                    return DiscountId;
            }
            // Reached when the role or history branch did not qualify, or when Restriction matches
            // no case.
            return 0;
        }

        /// <summary>
        /// Paging, sorting, search text and the active filter are passed straight to the provider;
        /// each row is mapped by FillDiscount rather than CBO.
        /// </summary>
        public List<DiscountInfo> DiscountsSearch(int PortalId, int RowIndex, int MaxRows, string SortColumn, string SortDirection, string Query, bool ActiveOnly)
        {
            List<DiscountInfo> List = new List<DiscountInfo>();

            using (IDataReader dr = DataProvider.Instance().Discount_Search(PortalId, RowIndex, MaxRows, SortColumn, SortDirection, Query, ActiveOnly))
            {
                while (dr.Read())
                {
                    List.Add(FillDiscount(dr));
                }
                dr.Close();
            }

            return List;
        }

        /// <summary>
        /// Same reader-to-list mapping as DiscountsSearch, for discounts the provider links to one
        /// product in the portal.
        /// </summary>
        public List<DiscountInfo> DiscountsForProduct(int PortalId, Guid ProductId)
        {
            List<DiscountInfo> List = new List<DiscountInfo>();

            using (IDataReader dr = DataProvider.Instance().Discount_ForProduct(PortalId, ProductId))
            {
                while (dr.Read())
                {
                    List.Add(FillDiscount(dr));
                }
                dr.Close();
            }

            return List;
        }

        /// <summary>
        /// Parses each column from its string form, so a DBNull in any numeric, bool or date column
        /// throws. ModuleId and the three list strings keep their constructor or default values,
        /// and Restriction is set to 0.
        /// </summary>
        private DiscountInfo FillDiscount(IDataRecord dr)
        {
            DiscountInfo di = new DiscountInfo
            {
                DiscountId = int.Parse(dr["DiscountId"].ToString()),
                PortalId = int.Parse(dr["PortalId"].ToString()),
                DiscountCode = dr["DiscountCode"].ToString(),
                DiscountCodeRequired = bool.Parse(dr["DiscountCodeRequired"].ToString()),
                StartDate = DateTime.Parse(dr["StartDate"].ToString()),
                EndDate = DateTime.Parse(dr["EndDate"].ToString()),
                Description = dr["Description"].ToString(),
                DiscountAmount = decimal.Parse(dr["DiscountAmount"].ToString()),
                DiscountPercent = decimal.Parse(dr["DiscountPercent"].ToString()),
                UserMaxUsage = int.Parse(dr["UserMaxUsage"].ToString()),
                TotalMaxUsage = int.Parse(dr["TotalMaxUsage"].ToString()),
                TotalUsageCount = int.Parse(dr["TotalUsageCount"].ToString()),
                Active = bool.Parse(dr["Active"].ToString()),
                Restriction = 0
            };

            return di;
        }
    }
}
