namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// The types of tax items which can be used to determine a tax rate. :)
    /// </summary>
    public enum TaxIdentifiers
    {
        /// <summary>
        /// Values are fixed explicitly so stored numbers stay valid.
        /// </summary>
        City = 0,
        State = 1,
        PostalCode = 2,
        Country = 3
    }
}
