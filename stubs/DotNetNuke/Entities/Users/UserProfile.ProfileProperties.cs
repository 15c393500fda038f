// Stand-in for the platform's UserProfile (part 012's members): the profile's properties with their values.
using DotNetNuke.Entities.Profile;

namespace DotNetNuke.Entities.Users
{
    public partial class UserProfile
    {
        public ProfilePropertyDefinitionCollection ProfileProperties
        {
            get
            {
                ProfilePropertyDefinitionCollection definitions = ProfileController.GetPropertyDefinitionsByPortal(-1);
                foreach (ProfilePropertyDefinition p in definitions)
                {
                    p.PropertyValue = GetPropertyValue(p.PropertyName);
                }
                return definitions;
            }
        }
    }
}
