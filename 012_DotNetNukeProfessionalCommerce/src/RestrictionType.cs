namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Specifies the types of restrictions for a product.
    /// </summary>
    public enum RestrictionType
    {
        /// <summary>
        /// Values are fixed explicitly so stored numbers keep their meaning if members are
        /// reordered.
        /// </summary>
        None = 0,
        Product = 1,
        ProductWithinDate = 2,
        MemberOfRole = 3,
        QualifyingProduct = 2,
        QualifyingRole = 3
    }
}
