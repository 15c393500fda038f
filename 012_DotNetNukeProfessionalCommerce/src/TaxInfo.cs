namespace DotNetNuke.Professional.Commerce
{
    /// <summary>A tax rate (percent) for places that match its identifier and qualifier.</summary>
    public class TaxInfo
    {
        public int TaxItemId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public TaxIdentifiers TaxIdentifier { get; set; }
        public string TaxQualifier { get; set; }
        public decimal TaxRate { get; set; }
    }
}
