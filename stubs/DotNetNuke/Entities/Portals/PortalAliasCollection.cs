// Stand-in for the platform's collection of portal aliases, keyed by alias (any letter case); enumerated as DictionaryEntry.
using System;
using System.Collections;

namespace DotNetNuke.Entities.Portals
{
    [Serializable]
    public partial class PortalAliasCollection : DictionaryBase
    {
        public PortalAliasInfo this[string key]
        {
            get { return (PortalAliasInfo)Dictionary[key.ToLowerInvariant()]; }
            set { Dictionary[key.ToLowerInvariant()] = value; }
        }

        public ICollection Keys
        {
            get { return Dictionary.Keys; }
        }

        public ICollection Values
        {
            get { return Dictionary.Values; }
        }

        public bool Contains(string key)
        {
            return Dictionary.Contains(key.ToLowerInvariant());
        }

        public void Add(string key, PortalAliasInfo value)
        {
            Dictionary.Add(key.ToLowerInvariant(), value);
        }
    }
}
