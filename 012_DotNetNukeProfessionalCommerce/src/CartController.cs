/*
 * Manages a shopper's cart across the data provider and temporary order lines. AddToCart resolves
 * a product by ID or SKU, prices it with any discount code, writes a temporary order line and
 * returns an encrypted cart key. Later calls decrypt that key back to the integer cart ID through
 * GetCartId. UpdateCart, UpdateAddress and UpdateDiscount change the stored cart row, while
 * GetCartAsJson assembles a JSON summary from CartListAsJson, GetTaxAmount and GetDiscount. Cart
 * keys and shopper keys are both encrypted with the host GUID, which each helper caches for 24
 * hours under the shared "HOSTGUID" cache entry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Data;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Security;
using DotNetNuke.Entities.Host;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;
using System.Web;
using System.Web.Hosting;
using System.Web.Caching;
using System.Web.UI;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Summary description for CartController
    /// </summary>
    public class CartController
    {
        /// <summary>
        /// Returns the encrypted key of the cart the item went into, or null when neither the
        /// product ID nor the SKU matches a product; in that case no cart is created. A caller has
        /// to keep the returned key, since a newly created cart ID is only reachable through it.
        /// </summary>
        public static string AddToCart(string CartKey, Guid ShopperId, int PortalId, int ModuleId, int UserId, int Qty, Guid ProductId, string discCode, string ProductSku)
        {
            int intCartId = -1;
            int intDiscountId = 0;

            // -1 marks "no cart yet"; it stays -1 for a null or empty key and makes the code below
            // create a cart once a product has been found.
            if (!string.IsNullOrEmpty(CartKey))
                intCartId = GetCartId(CartKey);

            ProductController productController = new ProductController();
            ProductInfo productItem = productController.Product_Get(PortalId, ModuleId, ProductId);
            // The SKU lookup runs only when the lookup by product ID finds nothing.
            if (productItem == null)
                productItem = productController.Product_GetFromSource(PortalId, ModuleId, ProductSku); //See if they passed us an SKU instead of a ProductID

            //If we didn't find a product then
            if (productItem == null)
                return null;

            // Creating the cart only after the product check means a failed product lookup never
            // leaves an empty cart behind.
            if (intCartId == -1)
                intCartId = DataProvider.Instance().CartSave(-1, ShopperId, PortalId, UserId);

            decimal decDiscount = new decimal(0);
            decimal decPrice = productItem.Price;

            // Any code other than the empty string is looked up; an unknown code leaves the
            // discount at 0 and DiscountId at 0. When a discount has both a percent and an amount,
            // the fixed amount is assigned second and wins. Example: Qty 3 at price 20 with 10%
            // gives 3 * 20 * 0.10 = 6; if the discount also has an amount of 5, the result becomes
            // 5.
            if (discCode != string.Empty)
            {
                DiscountController dc = new DiscountController();
                DiscountInfo di = dc.Discount_GetByCode(discCode, PortalId, ModuleId);
                if (di != null)
                {
                    intDiscountId = di.DiscountId;
                    if (di.DiscountPercent > new decimal(0))
                        decDiscount = (Qty * decPrice) * (di.DiscountPercent / 100);
                    if (di.DiscountAmount > new decimal(0))
                        decDiscount = di.DiscountAmount;
                }
            }

            OrderTempInfo ortemp = new OrderTempInfo();
            ortemp.SessionId = ShopperId.ToString();
            ortemp.UserID = UserId;
            ortemp.ProductId = ProductId;
            ortemp.ProductSku = productItem.ProductSKU;
            ortemp.ProductName = productItem.ProductName;
            ortemp.Qty = Qty;
            ortemp.Price = productItem.Price;
            // The line subtotal is net of the discount: with the numbers above, 60 - 6 = 54.
            ortemp.SubTotal = (Qty * decPrice) - decDiscount;
            ortemp.ShopperId = ShopperId;
            ortemp.Discount = decDiscount;
            ortemp.DiscountId = intDiscountId;
            OrderTempController orderTempController = new OrderTempController();
            orderTempController.OrderTemp_Add(ortemp);
            // The key is derived again from the integer ID, so both a new and an existing cart
            // yield a key that GetCartId decodes back to the same ID.
            CartKey = GetCartKey(intCartId);

            return CartKey;

        }
        /// <summary>
        /// Qty 0 removes the item instead of storing a zero quantity; any other value, negative
        /// ones included, goes to CartQuantityChange with the given discount. Nothing changes when
        /// the key is empty or decrypts to -1.
        /// </summary>
        public static void UpdateCart(string CartKey, int PortalId, Guid ShopperId, int Qty, Guid CartItemId, decimal Discount)
        {
            if (string.IsNullOrEmpty(CartKey))
                return;

            int intCartId = -1;
            if (!string.IsNullOrEmpty(CartKey))
                intCartId = GetCartId(CartKey);

            if (intCartId == -1)
                return;

            if (Qty == 0)
            {
                DataProvider.Instance().CartDeleteItem(CartItemId);
            }
            else
            {
                DataProvider.Instance().CartQuantityChange(CartItemId, Qty, Discount);
            }

            // Runs after both the delete branch and the quantity branch, so the cart's date moves
            // whichever branch was taken.
            DataProvider.Instance().CartUpdateDate(intCartId, PortalId); //Make sure we mark the cart to indicate that it has changed
        }
        /// <summary>
        /// Chooses the address in priority order: the one stored on the cart for this address type,
        /// then the logged-in user's saved address (UserId &gt; 0), then a blank AddressInfo. An
        /// empty country is filled from a GeoIP lookup on the current request's client address, so
        /// this method needs an HttpContext.
        /// </summary>
        public AddressInfo FillAddresses(Shopper u, string AddressType, string cartKey, int PortalId)
        {
            AddressInfo ai = null;
            AddressController addressController = new AddressController();
            //Overrides the user addresses
            ai = addressController.GetAddress(GetCartId(cartKey), PortalId, AddressType);
            if (((ai == null)) & (u.UserId > 0))
                ai = addressController.GetAddress(AddressType, PortalId, u);

            if (ai == null)
                ai = new AddressInfo();

            if ((string.IsNullOrEmpty(ai.Country)))
            {
                ai.Country = GeoIP.GetCountry(HttpContext.Current.Request.UserHostAddress, false, string.Empty, CountryValueOptions.CountryName);
            }

            return ai;
        }
        /// <summary>
        /// Replaces one of the cart's two addresses and keeps the rest of the cart row. The user,
        /// the other address, the order ID, the discount and the discount ID are read first and
        /// written back through CartSave. addressType is compared case-insensitively with
        /// "BILLINGADDRESS"; any other value sets the shipping address.
        /// </summary>
        public static void UpdateAddress(string cartKey, Guid ShopperId, int PortalId, string addressType, string Address)
        {
            string BillAddress = string.Empty;
            string ShipAddress = string.Empty;
            int UserId = -1;

            Guid OrderId = Guid.Empty;

            int CartId = -1;
            decimal Discount = new decimal(0);
            int DiscountId = -1;

            if (string.IsNullOrEmpty(cartKey)) //No items IN THE CART!!!
                return;

            CartId = GetCartId(cartKey);

            // If several rows come back, the values of the last one are kept.
            using (IDataReader dr = DataProvider.Instance().CartGet(CartId, PortalId))
            {
                while (dr.Read())
                {
                    UserId = int.Parse(dr["UserId"].ToString());
                    BillAddress = dr["BillingAddress"].ToString();
                    ShipAddress = dr["ShippingAddress"].ToString();
                    Discount = decimal.Parse(dr["Discount"].ToString());
                    DiscountId = int.Parse(dr["DiscountId"].ToString());

                    // A failed OrderId read or Guid parse is ignored and leaves OrderId as
                    // Guid.Empty.
                    try
                    {
                        if (!dr.IsDBNull(dr.GetOrdinal("OrderId")))
                            OrderId = new Guid(dr["OrderId"].ToString());
                    }
                    catch
                    { }
                }

                dr.Close();
            }

            if (addressType.ToUpperInvariant() == "BILLINGADDRESS")
            {
                BillAddress = Address;
            }
            else
                ShipAddress = Address;

            // An empty shipping address copies the billing one, so setting only billing also fills
            // shipping; an empty billing address is never filled from shipping.
            if (string.IsNullOrEmpty(ShipAddress))
                ShipAddress = BillAddress;

            CartId = DataProvider.Instance().CartSave(CartId, ShopperId, PortalId, UserId, BillAddress, ShipAddress, OrderId, Discount, DiscountId);
        }
        /// <summary>
        /// Only a key that decrypts to a positive cart ID is updated; an empty key gives -1 and is
        /// skipped without error.
        /// </summary>
        public static void UpdateDiscount(string CartKey, int PortalId, decimal Amount, int DiscountId)
        {
            int intCartId = GetCartId(CartKey);
            if (intCartId > 0)
                DataProvider.Instance().CartUpdateDiscount(intCartId, PortalId, Amount, DiscountId);
        }
        public static void UpdateOrderItemData(Guid OrderItemId, string Properties)
        {
            DataProvider.Instance().CartUpdateOrderItemData(OrderItemId, Properties);
        }
        /// <summary>
        /// Builds a JSON object with items, SubTotal, Tax (only when CollectTax is set), Shipping
        /// (only when CollectShipping is set), Discount and GrandTotal, each money value formatted
        /// as a string. Every field before GrandTotal appends its own trailing comma, so
        /// GrandTotal, written last, needs none.
        /// </summary>
        public string GetCartAsJson(Shopper CurrentUser, string CartKey, Guid ShopperId, int ModuleId, int PortalId)
        {
            CommerceSettings settings = new CommerceSettings(PortalId, ModuleId);

            StringBuilder sb = new StringBuilder();

            //This is the format for building your string
            sb.Append("{");
            sb.Append(JSON.Pair("items", CartListAsJson(ShopperId, PortalId, ModuleId), true));
            sb.Append(",");

            //SubTotal
            decimal decSubTotal = OrderUtils.GetSubTotal(ShopperId);
            sb.Append("\"SubTotal\":\"" + Format.FormatMoney(decSubTotal, PortalId, ModuleId) + "\"");
            sb.Append(",");

            //Calculate the tax
            AddressInfo ai = FillAddresses(CurrentUser, "BillTo", CartKey, PortalId);
            //Calculate taxes
            decimal decTax = new decimal(0);
            decimal decShipping = new decimal(0);
            decimal decDiscount = new decimal(0);
            decimal decTotal = new decimal(0);

            string strTax = string.Empty; //For the proper formatting of the output string

            // Tax uses the BillTo address from FillAddresses; with CollectTax off, tax stays 0 and
            // adds nothing to the total.
            if (settings.CollectTax)
            {
                decTax = GetTaxAmount(ai, ShopperId, ModuleId, PortalId);
                strTax = Format.FormatMoney(decTax, PortalId, ModuleId);
                sb.Append("\"Tax\":\"" + strTax + "\"");
                sb.Append(",");
            }

            if (settings.CollectShipping)
            {
                decShipping = OrderUtils.GetShipAmount(ShopperId, PortalId);
                sb.Append("\"Shipping\":\"" + Format.FormatMoney(decShipping, PortalId, ModuleId) + "\"");
                sb.Append(",");
            }

            // This is the cart-level discount read by GetDiscount, subtracted once from the
            // subtotal.
            decDiscount = GetDiscount(CartKey, PortalId);
            sb.Append("\"Discount\":\"" + Format.FormatMoney(decDiscount, PortalId, ModuleId) + "\"");
            sb.Append(",");

            // Example: subtotal 100, discount 10, tax 7.20 and shipping 5 give 100 - 10 + 7.20 + 5
            // = 102.20.
            decTotal = (decSubTotal - decDiscount + decTax + decShipping);
            sb.Append("\"GrandTotal\":\"" + Format.FormatMoney(decTotal, PortalId, ModuleId) + "\"");


            sb.Append("}");

            return sb.ToString();
        }
        /// <summary>
        /// Emits a JSON array with one object per temporary order line of the shopper and skips the
        /// SessionId column. Null columns become empty strings and decimal columns are formatted as
        /// money; every other column goes through JSON.Pair as text.
        /// </summary>
        public string CartListAsJson(Guid ShopperId, int PortalId, int ModuleId)
        {
            StringBuilder sb = new StringBuilder();
            int c = 0;

            sb.Append("["); //Start of the collection

            using (IDataReader dr = DataProvider.Instance().OrderTemp_List(ShopperId))
            {
                while (dr.Read())
                {
                    sb.Append("{");
                    for (int i = 0; i <= dr.FieldCount - 1; i++)
                    {
                        //Are we interested in this column
                        if (dr.GetName(i).ToString() != "SessionId")
                        {
                            if (dr.IsDBNull(i))
                            {
                                sb.Append(JSON.Pair(dr.GetName(i).ToString(), string.Empty));
                            }
                            else
                            {
                                if (dr.GetFieldType(i).ToString() == "System.Decimal")
                                {
                                    sb.Append("\"" + dr.GetName(i).ToString() + "\":\"" + Format.FormatMoney(Convert.ToDecimal(dr[i].ToString()), PortalId, ModuleId) + "\"");
                                }
                                else
                                {
                                    sb.Append(JSON.Pair(dr.GetName(i).ToString(), dr[i].ToString()));
                                }
                            }

                            if (i < dr.FieldCount - 1)
                            {
                                sb.Append(",");
                            }
                        }
                    }
                    // Each object ends with a comma, and the count c lets the last one be removed
                    // afterwards. Example: two rows give "[{...},{...}," trimmed to
                    // "[{...},{...}]"; with no rows the result is "[]".
                    sb.Append("},");
                    c++;
                }
                dr.Close();
            }

            if (c > 0)
                sb.Remove(sb.Length - 1, 1); //Remove the last comma

            sb.Append("]"); //End of the collection

            return sb.ToString();
        }
        /// <summary>
        /// Sums tax over the shopper's cart lines by calling OrderUtils.GetTaxAmount on each
        /// taxable line's SubTotal with the address's city, region, country and postal code. A null
        /// address or a cart with no taxable lines gives 0, and lines whose product is not found
        /// are skipped.
        /// </summary>
        public decimal GetTaxAmount(AddressInfo ai, Guid ShopperId, int ModuleId, int PortalId)
        {
            decimal decTaxAmount = new decimal(0);
            if (ai != null)
            {
                IDataReader cartItems = DataProvider.Instance().OrderTemp_List(ShopperId);
                ProductController pc = new ProductController();
                ProductInfo pi = null;

                while (cartItems.Read())
                {
                    pi = pc.Product_Get(PortalId, 0, new Guid(cartItems["ProductId"].ToString()));
                    if ((pi != null) && (pi.Taxable))
                        decTaxAmount = decTaxAmount + OrderUtils.GetTaxAmount(PortalId, ModuleId, Convert.ToDecimal(cartItems["SubTotal"]), ai.City, ai.Region, ai.Country, ai.PostalCode);
                }

                cartItems.Close();
            }

            return decTaxAmount;
        }
        /// <summary>
        /// Returns the Discount column of the cart row, taking the last row if several come back,
        /// or 0 when no row is found.
        /// </summary>
        public decimal GetDiscount(string CartKey, int PortalId)
        {
            int CartId = -1;

            CartId = GetCartId(CartKey);

            decimal Discount = new decimal(0);

            using (IDataReader dr = DataProvider.Instance().CartGet(CartId, PortalId))
            {
                while (dr.Read())
                {
                    Discount = decimal.Parse(dr["Discount"].ToString());
                }
                dr.Close();
            }
            return Discount;
        }

        /// <summary>
        /// Reverses GetShopperKey by decrypting a shopper key with the host GUID and returning the
        /// plain string; nothing checks that the result is a Guid.
        /// </summary>
        public static string GetShopperId(string shopperKey)
        {
            PortalSecurity objSecurity = new PortalSecurity();

            // The host GUID is cached for 24 hours under "HOSTGUID", the same entry each key
            // helper in this class reads, so all of them encrypt and decrypt with the same key.
            object objHost = DataCache.GetCache("HOSTGUID");
            string strHostGUID = string.Empty;

            if (objHost == null)
            {
                strHostGUID = Host.GUID.ToString();
                DataCache.SetCache("HOSTGUID", strHostGUID, DateTime.Now.AddHours(24));
            }
            else
                strHostGUID = Convert.ToString(objHost);

            string ShopperId = objSecurity.Decrypt(strHostGUID, shopperKey);

            return ShopperId;
        }

        public static string GetShopperKey(string shopperId)
        {
            // An empty shopper ID maps to an empty key without any encryption.
            if (string.IsNullOrEmpty(shopperId))
                return string.Empty;

            PortalSecurity objSecurity = new PortalSecurity();

            object objHost = DataCache.GetCache("HOSTGUID");
            string strHostGUID = string.Empty;

            if (objHost == null)
            {
                strHostGUID = Host.GUID.ToString();
                DataCache.SetCache("HOSTGUID", strHostGUID, DateTime.Now.AddHours(24));
            }
            else
                strHostGUID = Convert.ToString(objHost);

            return objSecurity.Encrypt(strHostGUID, shopperId);
        }


        /// <summary>
        /// Decrypts a cart key to its integer ID; an empty key returns -1, the value callers treat
        /// as "no cart". Convert.ToInt32 throws if the decrypted text is not a number.
        /// </summary>
        private static int GetCartId(string cartKey)
        {
            if (string.IsNullOrEmpty(cartKey))
                return -1;

            //We need to decrypt the CartID
            PortalSecurity objSecurity = new PortalSecurity();

            //Get the Host key which we then use to decrypt the data
            object objHost = DataCache.GetCache("HOSTGUID");
            string strHostGUID = string.Empty;

            if (objHost == null)
            {
                strHostGUID = Host.GUID.ToString();
                DataCache.SetCache("HOSTGUID", strHostGUID, DateTime.Now.AddHours(24));
            }
            else
                strHostGUID = Convert.ToString(objHost);

            string strKey = objSecurity.Decrypt(strHostGUID, cartKey);

            return System.Convert.ToInt32(strKey);
        }

        /// <summary>
        /// Encrypts the decimal text of the cart ID with the host GUID; GetCartId reverses it.
        /// </summary>
        private static string GetCartKey(int cartId)
        {
            PortalSecurity objSecurity = new PortalSecurity();

            //Get the Host key which we then use to encrypt the data
            object objHost = DataCache.GetCache("HOSTGUID");
            string strHostGUID = string.Empty;

            if (objHost == null)
            {
                strHostGUID = Host.GUID.ToString();
                DataCache.SetCache("HOSTGUID", strHostGUID, DateTime.Now.AddHours(24));
            }
            else
                strHostGUID = Convert.ToString(objHost);

            //gets encrypted cart id
            return objSecurity.Encrypt(strHostGUID, cartId.ToString());
        }
    }
}
