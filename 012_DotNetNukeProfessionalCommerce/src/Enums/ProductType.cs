namespace DotNetNuke.Professional.Commerce.Enums
{
    /// <summary>Product kinds as stored in ProductInfo.ProductType (ProductTypes plus recurring donations).</summary>
    public enum ProductType
    {
        Product = 0,
        Service = 1,
        Subscription = 2,
        Other = 3,
        Donation = 4
    }
}
