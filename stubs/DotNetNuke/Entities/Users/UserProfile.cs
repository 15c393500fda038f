// Stand-in for the platform's UserProfile: a user's profile properties (Profile table), by name.
using System;
using System.Collections.Generic;

namespace DotNetNuke.Entities.Users
{
    [Serializable]
    public partial class UserProfile
    {
        private readonly Dictionary<string, string> properties = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        public bool IsDirty { get; private set; }

        public string GetPropertyValue(string propName)
        {
            string value;
            return properties.TryGetValue(propName, out value) ? value : null;
        }

        /// <summary>
        /// This stub stores any name and sets IsDirty on every call. The platform's UserProfile
        /// sets only properties that are defined for the portal, and marks itself dirty only when a
        /// value changes.
        /// </summary>
        public void SetProfileProperty(string propName, string propValue)
        {
            properties[propName] = propValue;
            IsDirty = true;
        }

        internal IEnumerable<KeyValuePair<string, string>> Values
        {
            get { return properties; }
        }

        internal void Load(string propName, string propValue)
        {
            properties[propName] = propValue;
        }

        public string FirstName { get { return GetPropertyValue("FirstName"); } set { SetProfileProperty("FirstName", value); } }
        public string LastName { get { return GetPropertyValue("LastName"); } set { SetProfileProperty("LastName", value); } }
        public string FullName { get { return (FirstName + " " + LastName).Trim(); } }
        public string Street { get { return GetPropertyValue("Street"); } set { SetProfileProperty("Street", value); } }
        public string City { get { return GetPropertyValue("City"); } set { SetProfileProperty("City", value); } }
        public string Region { get { return GetPropertyValue("Region"); } set { SetProfileProperty("Region", value); } }
        public string Country { get { return GetPropertyValue("Country"); } set { SetProfileProperty("Country", value); } }
        public string PostalCode { get { return GetPropertyValue("PostalCode"); } set { SetProfileProperty("PostalCode", value); } }
        public string Telephone { get { return GetPropertyValue("Telephone"); } set { SetProfileProperty("Telephone", value); } }
        public string PreferredLocale { get { return GetPropertyValue("PreferredLocale"); } set { SetProfileProperty("PreferredLocale", value); } }
    }
}
