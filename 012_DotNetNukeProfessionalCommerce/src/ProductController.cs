/*
 * Manages product records through the DataProvider singleton: saving, listing, fetching by id or
 * SKU, deleting, reordering and producing JSON text. Most reads map rows onto ProductInfo with
 * CBO. Product_GetFromSource instead queries a table whose table and column names come from
 * CommerceSettings, and returns a transient product with an empty ProductId. Products_GetAsJson
 * writes reader columns directly as JSON pairs and substitutes defaults for nulls.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Text;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Controller class for Products
    /// </summary>
    public class ProductController
    {
        public void Product_Save(ProductInfo info)
        {
            // The name and description are URL-decoded before saving, so a literal % escape or +
            // in them is altered; for example, "50%25 off" is stored as "50% off" and "a+b" as "a
            // b".
            DataProvider.Instance().Product_Save(info.ProductId, 
                                                 info.PortalId, 
                                                 info.ModuleId, 
                                                 info.ProductGroupId, 
                                                 info.ProductSKU, 
                                                 System.Web.HttpUtility.UrlDecode(info.ProductName), 
                                                 System.Web.HttpUtility.UrlDecode(info.ProductDescription), 
                                                 info.Price, 
                                                 info.Cost, 
                                                 info.Retail, 
                                                 info.Active, 
                                                 info.AddToRoles, 
                                                 info.SendEmailTemplate, 
                                                 info.CustomAction, 
                                                 info.Taxable, 
                                                 info.ShipFee, 
                                                 info.ProductType, 
                                                 info.RequireShipAddress, 
                                                 info.Visible, 
                                                 info.AllowedRoles, 
                                                 info.PostOrderInstructions, 
                                                 info.InstructionsEnabled, 
                                                 info.ProductDetailPage,
                                                 info.RecLength,
                                                 info.RecInterval,
                                                 info.RecOccurances
                );
        }

        public ArrayList Product_List(int PortalId, int ModuleId, bool ShowAll)
        {
            // false fills the argument that Products_ListAsJSON fills with showDeleted.
            return CBO.FillCollection(DataProvider.Instance().Product_List(PortalId, 
                ModuleId, ShowAll, false), 
                typeof(ProductInfo)
                );
        }

        public ProductInfo Product_Get(int PortalId, int ModuleId, Guid ProductId)
        {
            // Guid.Empty short-circuits to null without a database call; Discount_Qualify relies
            // on this when no product is given.
            if (ProductId == Guid.Empty) { return null; }

            ProductInfo info = (ProductInfo)CBO.FillObject(DataProvider.Instance().Product_Get(PortalId, ModuleId, ProductId), typeof(ProductInfo));

            return info;
        }

        public ProductInfo Product_Get(int PortalId, int ModuleId, string ProductSku)
        {
            // Lookup by SKU instead of id, with no empty-value check; the result is null when no
            // row matches.
            ProductInfo info = (ProductInfo)CBO.FillObject(DataProvider.Instance().Product_Get(PortalId, ModuleId, ProductSku), typeof(ProductInfo));

            return info;
        }

        public void Product_Delete(int PortalId, int ModuleId, Guid ProductId, int PermDelete)
        {
            DataProvider.Instance().Product_Delete(PortalId, ModuleId, ProductId, PermDelete);
        }

        public void Product_ChangeSort(int PortalId, int ModuleId, Guid ProductId, int SortDirection)
        {
            DataProvider.Instance().Product_ChangeSort(PortalId, ModuleId, ProductId, SortDirection);
        }

        /// <summary>
        /// Reads a product from a source configured per portal and module, using the PDS settings
        /// for the key, name and price columns and the table. Any exception, such as an
        /// unconfigured source or a price that will not parse, is caught, and null is returned.
        /// </summary>
        public ProductInfo Product_GetFromSource(int PortalId, int ModuleId, string prodKey)
        {
            CommerceSettings settings = new CommerceSettings(PortalId, ModuleId);
            ProductInfo info = null;

            // The key passes through both XSS filters first, and single quotes are then doubled
            // when it is formatted into the query.
            prodKey = XSS.CheckSqlString(prodKey);
            prodKey = XSS.FilterScripts(prodKey);
        
            try
            {
                // sanitize the key
                string sql = @"SELECT {0} as ProductKey, {1} as ProductName, {2} as Price FROM {3} WHERE {0} = '{4}' LIMIT 1";
                // The settings values are placed into the text as given. For example, key column
                // Sku, table Items and a filtered key A'1 give: SELECT Sku as ProductKey, … FROM
                // Items WHERE Sku = 'A''1' LIMIT 1.
                sql = String.Format(sql, 
                    settings.PDSProductId, 
                    settings.PDSProductName, 
                    settings.PDSProductPrice, 
                    settings.PDSSource, 
                    prodKey == null ? null : prodKey.Replace("'", "''"));

                using (IDataReader r = DataProvider.Instance().ExecuteSQL(sql))
                {
                    while (r.Read())
                    {
                        // A new object is built per row, so if several rows came back the last one
                        // would win; ProductId stays Guid.Empty to mark a product that does not
                        // come from the products table.
                        info = new ProductInfo();
                        info.ProductId = Guid.Empty;
                        info.ProductSKU = r["ProductKey"].ToString();
                        info.ProductName = r["ProductName"].ToString();
                        // decimal.Parse uses the current culture, so the price text must match its
                        // number format or the catch returns null.
                        info.Price = decimal.Parse(r["Price"].ToString());
                    }
                    r.Close();
                }
            }
            catch
            {
                // can't throw an error here b/c this method requires the PE/ProPack
            }

            return info;
        }

        /// <summary>
        /// Each product is serialized by JSON.ConvertFromObjectToJSON and followed by a comma. The
        /// trailing comma is trimmed, so an empty list yields [].
        /// </summary>
        public string Products_ListAsJSON(int ModuleId, int PortalId, int PageIndex, int PageSize, string Sort, string SortColumn, string Search, bool showAll, bool showDeleted)
        {
            System.Text.StringBuilder sb = new System.Text.StringBuilder();
            List<ProductInfo> li = CBO.FillCollection<ProductInfo>(DataProvider.Instance().Product_List(PortalId, ModuleId, showAll, showDeleted));

            sb.Append("[");
            foreach (ProductInfo dr in li)
            {
                sb.Append(JSON.ConvertFromObjectToJSON(dr));
                sb.Append(",");
            }
 
            if (sb.ToString().EndsWith(","))
                sb.Remove(sb.Length - 1, 1);

            sb.Append("]");
            return sb.ToString();
        }

        /// <summary>
        /// Writes one flat object from the reader's columns, with every value passed to JSON.Pair
        /// as a string, numbers included. A product that returns no row yields {}.
        /// </summary>
        public string Products_GetAsJson(int PortalId, Guid ProductId)
        {
            StringBuilder json = new StringBuilder();
            int RealRecordCount = 0;
            json.Append("{");

            using (IDataReader r = DataProvider.Instance().Product_Get(PortalId, -1, ProductId))
            {
                while (r.Read())
                {
                    for (int i = 0; i <= r.FieldCount - 1; i++)
                    {
                        if (r.IsDBNull(i))
                        {
                            // GetDataTypeName depends on the provider, and only the exact name int
                            // gets -1; null bigint, smallint or decimal columns become empty
                            // strings.
                            if (r.GetDataTypeName(i).ToLowerInvariant() == "int")
                            {
                                json.Append(JSON.Pair(r.GetName(i).ToString(), "-1"));
                            }
                            else
                            {
                                json.Append(JSON.Pair(r.GetName(i).ToString(), string.Empty));
                            }
                        }
                        else
                        {
                            json.Append(JSON.Pair(r.GetName(i).ToString(), r[i].ToString()));
                        }

                        // The comma goes only between fields, so the last pair of a row is not
                        // followed by one.
                        if (i < r.FieldCount - 1)
                        {
                            json.Append(",");
                        }
                    }
                    RealRecordCount = RealRecordCount + 1;
                }
                r.Close();
            }

            json.Append("}");
            return json.ToString();
        }
    }
}
