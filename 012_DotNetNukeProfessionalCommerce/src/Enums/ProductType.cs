namespace DotNetNuke.Professional.Commerce.Enums
{
    /// <summary>Product kinds as stored in ProductInfo.ProductType beyond ProductTypes (0-3): recurring donations.</summary>
    public enum ProductType
    {
        Donation = 4
    }
}
