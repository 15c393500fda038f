// Stand-in for the platform's ProfilePropertyDefinitionCollection: profile properties, found by name.
using System;
using System.Collections;

namespace DotNetNuke.Entities.Profile
{
    public partial class ProfilePropertyDefinitionCollection : CollectionBase
    {
        public ProfilePropertyDefinition this[int index]
        {
            get { return (ProfilePropertyDefinition)List[index]; }
        }

        public ProfilePropertyDefinition this[string name]
        {
            get
            {
                foreach (ProfilePropertyDefinition p in List)
                {
                    if (string.Equals(p.PropertyName, name, StringComparison.OrdinalIgnoreCase)) return p;
                }
                return null;
            }
        }

        public int Add(ProfilePropertyDefinition value)
        {
            return List.Add(value);
        }
    }
}
