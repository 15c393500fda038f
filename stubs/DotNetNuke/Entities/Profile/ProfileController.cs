// Stand-in for the platform's ProfileController: the portal's profile properties (the stand-in's standard
// set) and saving a user's profile.
using DotNetNuke.Entities.Users;

namespace DotNetNuke.Entities.Profile
{
    public partial class ProfileController
    {
        public static readonly string[] StandardProperties = { "FirstName", "LastName", "Street", "City", "Region", "Country", "PostalCode", "Telephone", "PreferredLocale" };

        /// <summary>
        /// Returns the same nine fixed properties for any portal; the platform loads the portal's
        /// own property definitions from its database.
        /// </summary>
        public static ProfilePropertyDefinitionCollection GetPropertyDefinitionsByPortal(int portalId)
        {
            ProfilePropertyDefinitionCollection definitions = new ProfilePropertyDefinitionCollection();
            for (int i = 0; i < StandardProperties.Length; i++)
            {
                definitions.Add(new ProfilePropertyDefinition(portalId) { PropertyName = StandardProperties[i], ViewOrder = i, Visible = true, DefaultValue = string.Empty });
            }
            return definitions;
        }

        public static void UpdateUserProfile(UserInfo user)
        {
            UserController.UpdateUser(user.PortalID, user);
        }
    }
}
