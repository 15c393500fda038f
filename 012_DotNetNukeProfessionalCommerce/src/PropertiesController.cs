/*
 * Manages the custom properties defined for an object, keyed by portal, object type and owner key.
 * Reads go through one provider call, with an overload that drops disabled entries afterwards.
 * JSON, get, save and delete each map to a single step over the same definitions.
 */
using System.Collections.Generic;
using System.Text;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class PropertiesController
    {
        /// <summary>The object's properties in sort order; disabled ones only when includeDisabled.</summary>
        public List<PropertiesInfo> ListProperties(int PortalId, int ObjectType, string ObjectOwnerKey, bool includeDisabled)
        {
            List<PropertiesInfo> list = new List<PropertiesInfo>();
            // Filtering runs after the full list is read, so the provider's order is kept.
            foreach (PropertiesInfo p in ListProperties(PortalId, ObjectType, ObjectOwnerKey))
            {
                if (includeDisabled || p.IsEnabled)
                {
                    list.Add(p);
                }
            }
            return list;
        }

        public List<PropertiesInfo> ListProperties(int PortalId, int ObjectType, string ObjectOwnerKey)
        {
            return CBO.FillCollection<PropertiesInfo>(DataProvider.Instance().ListProperties(PortalId, ObjectType, ObjectOwnerKey));
        }

        /// <summary>
        /// Returns the objects joined by commas with no enclosing brackets. Two properties give
        /// "{...},{...}" and none gives an empty string, so callers must wrap the result to get an
        /// array. Disabled properties are included.
        /// </summary>
        public string ListPropertiesJSON(int PortalId, int ObjectType, string ObjectOwnerKey)
        {
            StringBuilder sb = new StringBuilder();
            foreach (PropertiesInfo p in ListProperties(PortalId, ObjectType, ObjectOwnerKey))
            {
                if (sb.Length > 0) sb.Append(",");
                sb.Append(JSON.ConvertFromObjectToJSON(p));
            }
            return sb.ToString();
        }

        public PropertiesInfo GetProperty(int PropertyDefId, int PortalId)
        {
            // Looks the definition up by its id within the portal, not by owner key.
            return (PropertiesInfo)CBO.FillObject(DataProvider.Instance().GetProperties(PropertyDefId, PortalId), typeof(PropertiesInfo));
        }

        public int SaveProperty(PropertiesInfo p)
        {
            return DataProvider.Instance().SaveProperty(p.PropertyDefId, p.ObjectType, p.ObjectOwnerKey, p.PortalId, p.PropertyName, p.DataType, p.IsRequired, p.ValidationExpression, p.SortPriority, p.DefaultValue, p.IsEnabled);
        }

        public void DeleteProperty(int PortalId, int PropertyDefId)
        {
            DataProvider.Instance().DeleteProperty(PortalId, PropertyDefId);
        }
    }
}
