namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A category row of the library (dl_Category), filled by CBO.
    /// </summary>
    public class DocumentLibraryInfoCategory
    {
        public int CategoryId { get; set; }
        public int CategoryParentId { get; set; }
        public string CategoryName { get; set; }
        public int CategoryLevel { get; set; }
        public bool CategoryInheritSecurity { get; set; }
        public bool CategoryDirectViewOnly { get; set; }
        public string CategoryDirectKey { get; set; }
        public int PortalId { get; set; }
    }
}
