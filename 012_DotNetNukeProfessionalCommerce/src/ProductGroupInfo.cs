/*
 * A named product group of one store module, with its sort position.
 */
namespace DotNetNuke.Professional.Commerce
{
    public class ProductGroupInfo
    {
        public int ProductGroupId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public string GroupName { get; set; }
        public int SortOrder { get; set; }
    }
}
