/*
 * Static helpers that price a shopper's cart. They total the temporary order rows for a shopper,
 * add per-product shipping fees and sum the tax rates matching an address. They also decide which
 * discount applies to a product and how much it takes off, reading usage counts and required roles
 * through the data provider. Role helpers turn semicolon-separated role ids into display names
 * from the current portal's roles, so those need a live HTTP request with PortalSettings in its
 * items.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.SqlClient;
using DotNetNuke.Common.Utilities;
namespace DotNetNuke.Professional.Commerce.Utilities
{
	public class OrderUtils
	{
		#region Utilities

        //Utilities

		public static decimal GetShipAmount(Guid ShopperId, int PortalId)
		{
            // Sums ShipFee times quantity over the shopper's temporary order rows, skipping
            // products that can't be found or have no fee. For example, a fee of 2.50 on a row of
            // 3 plus a free item gives 7.50.
            decimal shipAmount = 0;
            ProductController productController = new ProductController();

            IDataReader dr = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().OrderTemp_List(ShopperId);

            ProductInfo pvars = null;
            while (dr.Read())
            {
                // Products are looked up with module id 0 and the row's ProductId, which must
                // parse as a Guid.
                pvars = productController.Product_Get(PortalId, 0, new Guid(dr["ProductId"].ToString()));
                if (pvars != null && pvars.ShipFee > 0)
                    shipAmount += pvars.ShipFee * Convert.ToInt32(dr["Qty"]);
            }
            dr.Close();
            return shipAmount;
			
		}

        public static decimal GetGrandTotal(Guid ShopperId)
		{
			// Sums Price times Qty over the shopper's temporary order items. On any exception it
			// returns whatever had been summed up to that point, such as 0 when the list cannot be
			// loaded.
			decimal gt = 0;
			try
			{
				OrderTempController o = new OrderTempController();	
			
				ArrayList arrayList = o.OrderTemp_List(ShopperId);
				for (int i = 0; i <= arrayList.Count - 1; i++)
				{
					OrderTempInfo otempInfo = (OrderTempInfo) arrayList[i];

					gt += (otempInfo.Price * otempInfo.Qty);
				}
				
				return gt;
			}
			catch 
			{return gt;}
		}
		public static decimal GetSubTotal(Guid ShopperId)
		{
			// Like GetGrandTotal, but it adds each item's stored SubTotal rather than recomputing
			// Price times Qty, with the same partial-sum result on failure.
			decimal gt = 0;
			try
			{
				OrderTempController o = new OrderTempController();	
			
				ArrayList arrayList = o.OrderTemp_List(ShopperId);
				for (int i = 0; i <= arrayList.Count - 1; i++)
				{
					OrderTempInfo otempInfo = (OrderTempInfo) arrayList[i];

					gt += (otempInfo.SubTotal);
				}
				
				return gt;
			}
			catch 
			{return gt;}
		}

        /// <summary>
        /// Finds the automatic discount for a product: the first active discount needing no code
        /// whose role and past-purchase conditions the user meets. Returns null when none does.
        /// </summary>
        public static DiscountInfo GetDiscount(int PortalId, int UserId, Guid ProductId)
        {
            DiscountInfo info = null;

            DiscountController objDiscount = new DiscountController();

            DotNetNuke.Entities.Users.UserInfo uInfo = null;
            // Anonymous users (UserId 0 or below) get no user record, and any discount with role
            // or purchase conditions fails for them.
            if (UserId > 0)
            {
                DotNetNuke.Entities.Users.UserController uCtrl = new DotNetNuke.Entities.Users.UserController();
                uInfo = uCtrl.GetUser(PortalId, UserId);
            }

            foreach (DiscountInfo dInfo in objDiscount.DiscountsForProduct(PortalId, ProductId))
            {
                if (dInfo.DiscountCodeRequired == false && dInfo.Active)
                {
                    info = dInfo;

                    bool hasRoleDiscounts = false;
                    bool eligibleForRoleDiscount = false;

                    //----------------- check member roles -----------------//
                    using (IDataReader reader = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_ListReqRoles(dInfo.DiscountId))
                    {
                        // Any role row marks the discount as role-restricted; one matching role
                        // among the user's roles is enough.
                        while (reader.Read())
                        {
                            hasRoleDiscounts = true;
                            if (UserId > 0 && uInfo.IsInRole(reader["RoleName"].ToString()))
                            {
                                eligibleForRoleDiscount = true; 
                            }
                        }
                        reader.Close();   
                    }

                    //----------------- check past purchases -----------------//

                    bool hasQualifyingCondition = false;
                    bool eligibleForQualifier = false;

                    // Any qualifier row marks the discount as needing a past purchase. The user
                    // qualifies when one of their paid orders of this same ProductId has a
                    // DatePaid strictly between that row's start and end dates.
                    using (IDataReader reader = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_ListReqProducts(dInfo.DiscountId))
                    {
                        while (reader.Read())
                        {
                            hasQualifyingCondition = true;
                            if (UserId > 0)
                            {
                                // Dates are parsed from their string form, so they follow the
                                // current culture's format.
                                DateTime startDate = DateTime.Parse(reader["QualifyStartDate"].ToString());
                                DateTime endDate = DateTime.Parse(reader["QualifyEndDate"].ToString());
                                using (IDataReader r = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().OrderDetails_ListByProductIdForUser(PortalId, ProductId, UserId))
                                {
                                    while (r.Read())
                                    {
                                        DateTime purchaseDate = DateTime.Parse(r["DatePaid"].ToString());
                                        if (purchaseDate > startDate && purchaseDate < endDate)
                                        {
                                            eligibleForQualifier = true;
                                        }
                                    }
                                    r.Close();
                                }
                            }
                        }
                        reader.Close();  
                    }

                    // These checks run in order and each can overwrite info. A failed role check
                    // followed by a met purchase condition would set info back to dInfo, which the
                    // combined check below undoes by demanding both.
                    if (hasRoleDiscounts == true) // This discount has roles
                    {
                        if (eligibleForRoleDiscount)
                        {
                            info = dInfo;
                        }
                        else
                        {
                            info = null;
                        }
                    }

                    if (hasQualifyingCondition == true) // This discount requires qualifying purchasing condition
                    {
                        if (eligibleForQualifier) // contains qualifying condition valid products
                        {
                            info = dInfo;
                        }
                        else
                        {
                            info = null;
                        }
                    }

                    if (hasQualifyingCondition == true && hasRoleDiscounts == true)
                    {
                        if (eligibleForQualifier && eligibleForRoleDiscount == true)
                        {
                            info = dInfo;
                        }
                        else
                        {
                            info = null;
                        }
                    }

                    // A discount with no conditions keeps info set, so the first such discount in
                    // the list wins; otherwise the loop tries the next one.
                    if (info != null)
                    {
                        break;
                    }
                }
            }

            return info;
        }

        /// <summary>
        /// Computes the discount for a known discount id. It gives zero for a missing discount or
        /// an anonymous user; otherwise it gives the per-unit value times the quantity, capped at
        /// UserMaxUsage units.
        /// </summary>
        public static decimal GetDiscount(int DiscountId, int UserId, Guid ProductId, decimal Price, int Quantity, int PortalId, int ModuleId)
        {
            DiscountController objD = new DiscountController();
            decimal amount = 0;
            DiscountInfo dInfo = objD.Discount_Get(DiscountId, PortalId, ModuleId);

            if (dInfo == null) return 0;

            if (UserId > 0)
            {
                int userCount = 0;
                // If the usage count lookup throws, the count stays 0 and the user is treated as
                // never having used the discount.
                try { userCount = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_UserUsageCount(UserId, dInfo.DiscountId); }
                catch { }

                // Only a user below UserMaxUsage gets any amount; with UserMaxUsage 0 and a count
                // of 0 this test fails and the result is 0.
                if (userCount < dInfo.UserMaxUsage)
                {
                    // Price is treated as a unit price; a positive fixed DiscountAmount replaces
                    // the percentage value rather than adding to it.
                    if (dInfo.DiscountPercent > 0)
                    {
                        amount = Price * (dInfo.DiscountPercent / 100);
                    }
                    if (dInfo.DiscountAmount > 0)
                    {
                        amount = dInfo.DiscountAmount;
                    }
                    // Example: DiscountAmount 5, Quantity 5 and UserMaxUsage 3 give 5 times 3 =
                    // 15, since only UserMaxUsage units are discounted.
                    if (dInfo.UserMaxUsage > 0)
                    {
                        if (Quantity <= dInfo.UserMaxUsage)
                        {
                            amount = amount * Quantity;
                        }
                        else
                        {
                            amount = amount * dInfo.UserMaxUsage;
                        }
                    }
                    else
                    {
                        amount = amount * Quantity;
                    }

                    // Once the discount's total usage has reached TotalMaxUsage the result is
                    // zero, which also happens when both are 0.
                    if (dInfo.TotalUsageCount >= dInfo.TotalMaxUsage)
                    {
                        amount = 0;
                    }
                }
            }
            else
            {
                return 0;
            }
            return amount;
        }

        /// <summary>
        /// Convenience overloads default the discount code to empty and the quantity to 1.
        /// </summary>
        public static decimal GetDiscount(int UserId, string ShopperId, Guid ProductId, decimal Price)
        {
            return (OrderUtils.GetDiscount(UserId, ShopperId, ProductId, Price, string.Empty, 1));
        }

        public static decimal GetDiscount(int UserId, string ShopperId, Guid ProductId, decimal Price, string DiscountCode)
        {
            return (OrderUtils.GetDiscount(UserId, ShopperId, ProductId, Price, DiscountCode, 1));
        }

        public static decimal GetDiscount(int UserId, string ShopperId, Guid ProductId, decimal Price, int Quantity)
        {
            return (OrderUtils.GetDiscount(UserId, ShopperId, ProductId, Price, string.Empty, Quantity));
        }

        /// <summary>
        /// Main amount calculation. CheckForDiscount picks the discount for the product, user and
        /// code, and then the same usage, unit-value, quantity-cap and total-usage rules as the
        /// id-based overload apply. Unlike that overload, anonymous users are turned away only for
        /// Restriction 3 discounts.
        /// </summary>
        public static decimal GetDiscount(int UserId, string ShopperId, Guid ProductId, decimal Price, string DiscountCode, int Quantity)
		{
            decimal amount = 0;
            DiscountInfo dInfo = null;
            DiscountController objD = new DiscountController();

            //discount for this product based on price and quantity

            dInfo = objD.CheckForDiscount(ProductId, UserId, DiscountCode);

            if (dInfo == null) return amount; 

            // Restriction 3 limits the discount to its required roles: anonymous users get 0, and
            // signed-in users must hold one of the roles listed by GetDiscountRoles.
            // PortalSecurity.IsInRoles is given only the role list, so membership is judged for
            // the current request's user rather than for UserId.
            if (dInfo.Restriction == 3)
            {
                if (UserId > 0)
                {
                    string roleList = string.Empty;
                    roleList = GetDiscountRoles(dInfo.DiscountId, dInfo.PortalId);
                    bool inrole = DotNetNuke.Security.PortalSecurity.IsInRoles(roleList);
                    if (!inrole)
                    {
                        return amount; //exit
                    }
                }
                else
                {
                    return amount;//exit
                }
            }

            int userCount = 0;
            try { userCount = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_UserUsageCount(UserId, dInfo.DiscountId); }
            catch { }

            if (userCount < dInfo.UserMaxUsage) 
            {
                if (dInfo.DiscountPercent > 0)
                {
                    amount = Price * (dInfo.DiscountPercent / 100);
                }
                if (dInfo.DiscountAmount > 0)
                {
                    amount = dInfo.DiscountAmount;
                }
                if (dInfo.UserMaxUsage > 0)
                {
                    if (Quantity <= dInfo.UserMaxUsage)
                    {
                        amount = amount * Quantity;
                    }
                    else
                    {
                        amount = amount * dInfo.UserMaxUsage;
                    }
                }
                else
                {
                    amount = amount * Quantity;
                }
            
                if (dInfo.TotalUsageCount >= dInfo.TotalMaxUsage)
                {
                    amount = 0;
                }
            }
			return amount;
		}

        public static int GetDiscountId(Guid ProductId, int UserId, int Quantity)
        {
            return (OrderUtils.GetDiscountId(ProductId, UserId, Quantity, string.Empty));
        }

        /// <summary>
        /// Returns the id of the discount the code-based GetDiscount would use, or 0 when none
        /// applies, after the same CheckForDiscount, Restriction 3 and per-user usage checks.
        /// </summary>
        public static int GetDiscountId(Guid ProductId, int UserId, int Quantity, string DiscountCode)
        {
            DiscountInfo dInfo = null;
            DiscountController objD = new DiscountController();

            dInfo = objD.CheckForDiscount(ProductId, UserId, DiscountCode);
            if (dInfo == null) return 0;

            if (dInfo.Restriction == 3)
            {
                if (UserId > 0)
                {
                    string roleList = string.Empty;
                    roleList = GetDiscountRoles(dInfo.DiscountId, dInfo.PortalId);
                    bool inrole = DotNetNuke.Security.PortalSecurity.IsInRoles(roleList);
                    if (!inrole)
                    {
                        return 0;
                    }
                }
                else
                {
                    return 0;
                }
            }

            int userCount = 0;
            try { userCount = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_UserUsageCount(UserId, dInfo.DiscountId); }
            catch { }

            // Every branch inside returns the id, so any user below UserMaxUsage gets it
            // regardless of the amount fields. TotalMaxUsage is not consulted here, so the id can
            // be non-zero while the amount is 0.
            if (userCount < dInfo.UserMaxUsage)
            {
                if (dInfo.DiscountPercent > 0)
                {
                    return dInfo.DiscountId;
                }
                if (dInfo.DiscountAmount > 0)
                {
                    return dInfo.DiscountId;
                }
                if (dInfo.UserMaxUsage > 0)
                {
                    if (Quantity <= dInfo.UserMaxUsage)
                    {
                        return dInfo.DiscountId;
                    }
                    else
                    {
                        return dInfo.DiscountId;
                    }
                }
                else
                {
                    return dInfo.DiscountId;
                }
            }

            return 0;
        }

        /// <summary>
        /// Builds a semicolon-terminated list of role names such as "Members;Staff;", the form
        /// passed to PortalSecurity.IsInRoles. Role ids with no role in the portal are skipped, and
        /// no rows give an empty string.
        /// </summary>
        public static string GetDiscountRoles(int DiscountId, int PortalId)
        {
            IDataReader reader = DotNetNuke.Professional.Commerce.Data.DataProvider.Instance().Discount_ListReqRoles(DiscountId);
            string roleList = string.Empty;
            DotNetNuke.Security.Roles.RoleController rCtrl = new DotNetNuke.Security.Roles.RoleController();
            while (reader.Read())
            {
                DotNetNuke.Security.Roles.RoleInfo rInfo = rCtrl.GetRole(Convert.ToInt32(reader["RoleId"]), PortalId);
                if (rInfo != null) roleList = roleList + rInfo.RoleName + ";";
            }
            reader.Close();
            return roleList;
        }
        
        /// <summary>
        /// Adds SubTotal times each matching rate divided by 100, so rates stack: rates of 5 and
        /// 2.5 on a subtotal of 200 give 10 + 5 = 15. No matching rows give 0, and rates are read
        /// through their string form, so parsing follows the current culture.
        /// </summary>
        public static decimal GetTaxAmount(int PortalId, int ModuleId, decimal SubTotal, string City, string Region, string Country, string PostalCode)
        {
            decimal amount = 0;
            TaxController objK = new TaxController();

            IDataReader reader = objK.Tax_GetRates(PortalId, ModuleId, City, Region, PostalCode, Country);
            while (reader.Read())
            {
                amount = amount + (SubTotal * (Convert.ToDecimal(reader["TaxRate"].ToString()) / 100));
            }
            reader.Close();
            return amount;
        }

        /// <summary>
        /// Turns semicolon-separated role ids into a semicolon-terminated list of names. -1 becomes
        /// "All Users" and -3 "Unauthenticated Users"; -10, empty entries and ids with no matching
        /// portal role are dropped, so "-1;;-10;" gives "All Users;". Any exception, such as from a
        /// null Roles string, makes the whole result empty.
        /// </summary>
        public static string GetRoleNames(string Roles)
        {
            string roleDisp,role;
            try
            {
                roleDisp = "";
                role = null;

                foreach (string item in Roles.Split(';'))
                {
                    role = item;
                    if (!String.IsNullOrEmpty(role) && role != null)
                    {
                        if (role != "-10") //Module Owner -10
                        {
                            switch (role)
                            {
                                case "-1":
                                    roleDisp = roleDisp + "All Users" + ";";
                                    break;
                                case "-3":
                                    roleDisp = roleDisp + "Unauthenticated Users" + ";";
                                    break;
                                default:
                                    string tempRole = GetRole(role);
                                    if (tempRole != null)
                                        roleDisp = roleDisp + tempRole + ";";
                                    break;
                            }
                        }
                    } // end if is not null or empty
                }
            }
            catch 
            {
                roleDisp = string.Empty;
            }
            return roleDisp;
        }

        /// <summary>
        /// Linear search of the portal roles by numeric id, returning null when none matches.
        /// Convert.ToInt32 throws on a non-numeric id, which GetRoleNames catches.
        /// </summary>
        private static string GetRole(string role)
        {
            ArrayList roles = GetRoles();
            int x = 0;

            //Individual Role Permissions
            DotNetNuke.Security.Roles.RoleInfo rinfo = null;
			for(x=0 ; x <= roles.Count - 1;x++) 
			{
				rinfo = (DotNetNuke.Security.Roles.RoleInfo)roles[x];
                if(rinfo.RoleID == Convert.ToInt32(role))
				{
					return rinfo.RoleName;
				}				
			}
            return null;
        }

        private static ArrayList GetRoles()
        {
            // The portal comes from the request's PortalSettings item, so this needs a current
            // HTTP context.
            DotNetNuke.Entities.Portals.PortalSettings objPortalSettings = (DotNetNuke.Entities.Portals.PortalSettings)System.Web.HttpContext.Current.Items["PortalSettings"];
            int sCurrentPortalId = objPortalSettings.PortalId;

            // A cached list under the portal id followed by "RoleNames" is used when present; a
            // miss loads the roles from RoleController and does not store them here.
            object o = System.Web.HttpContext.Current.Cache[sCurrentPortalId + "RoleNames"];
            ArrayList arrayRoles = null;
            if (o == null)
            {
                DotNetNuke.Security.Roles.RoleController r = new DotNetNuke.Security.Roles.RoleController();
                arrayRoles = r.GetPortalRoles(sCurrentPortalId);
            }
            else
            {
                arrayRoles = (ArrayList)o;
            }
            return arrayRoles;
        }
        #endregion
    
	}
}
