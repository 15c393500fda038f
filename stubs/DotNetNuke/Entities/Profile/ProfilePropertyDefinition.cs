// Stand-in for the platform's ProfilePropertyDefinition: one profile property of a portal (and its value for a user).
namespace DotNetNuke.Entities.Profile
{
    public partial class ProfilePropertyDefinition
    {
        public ProfilePropertyDefinition()
        {
        }

        public ProfilePropertyDefinition(int portalId)
        {
            PortalId = portalId;
        }

        public int PortalId { get; set; }
        public string PropertyName { get; set; }
        public string PropertyValue { get; set; }
        public string DefaultValue { get; set; }
        public bool Required { get; set; }
        public bool Visible { get; set; }
        public int ViewOrder { get; set; }
    }
}
