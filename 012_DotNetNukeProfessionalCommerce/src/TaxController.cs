/*
 * Stores a module's tax rates and finds the ones for an address. Tax_GetRates hands back the
 * provider's open reader, which the caller must dispose. Tax_ListJSON fills TaxInfo objects and
 * writes the JSON array by hand. Save and delete pass their values straight to the provider.
 */
using System.Data;
using System.Text;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class TaxController
    {
        /// <summary>The rates that apply to an address (column TaxRate, percent).</summary>
        public IDataReader Tax_GetRates(int PortalId, int ModuleId, string City, string Region, string PostalCode, string Country)
        {
            return DataProvider.Instance().Tax_GetRates(PortalId, ModuleId, City, Region, PostalCode, Country);
        }

        public string Tax_ListJSON(int PortalId, int ModuleId, string Currency)
        {
            StringBuilder sb = new StringBuilder("[");
            foreach (TaxInfo t in CBO.FillCollection<TaxInfo>(DataProvider.Instance().Tax_List(PortalId, ModuleId)))
            {
                if (sb.Length > 1) sb.Append(",");
                sb.Append("{");
                sb.Append(JSON.Pair("TaxItemId", t.TaxItemId.ToString(), true) + ",");
                // The identifier is written twice: as its number, raw, and as its enum name,
                // quoted.
                sb.Append(JSON.Pair("TaxIdentifier", ((int)t.TaxIdentifier).ToString(), true) + ",");
                sb.Append(JSON.Pair("TaxIdentifierName", t.TaxIdentifier.ToString()) + ",");
                sb.Append(JSON.Pair("TaxQualifier", t.TaxQualifier) + ",");
                // The invariant format "0.00##" keeps two to four decimals: 6 becomes "6.00", 8.25
                // stays "8.25" and 7.125 stays "7.125". The result is a JSON number.
                sb.Append(JSON.Pair("TaxRate", t.TaxRate.ToString("0.00##", System.Globalization.CultureInfo.InvariantCulture)));
                sb.Append("}");
            }
            return sb.Append("]").ToString();
        }

        public int Tax_Save(TaxInfo t)
        {
            // The enum is stored as its integer value.
            return DataProvider.Instance().Tax_Save(t.TaxItemId, t.PortalId, t.ModuleId, (int)t.TaxIdentifier, t.TaxQualifier, t.TaxRate);
        }

        public void Tax_Delete(int PortalId, int TaxItemId)
        {
            DataProvider.Instance().Tax_Delete(PortalId, TaxItemId);
        }
    }
}
