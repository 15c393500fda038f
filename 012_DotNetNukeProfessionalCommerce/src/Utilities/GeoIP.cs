namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// Country of a visitor's address. No address-to-country database ships with the store, so the
    /// country is unknown (empty) and the shopper's own entry is used.
    /// </summary>
    public class GeoIP
    {
        public static string GetCountry(string ipAddress, bool useCache, string dataFile, CountryValueOptions option)
        {
            return string.Empty;
        }
    }
}
