/*
 * Lists, serializes and saves a module's product groups through the data provider. The JSON form
 * is the same list run through JSON.ConvertFromListToJSON with no currency. Saving passes the id,
 * portal, module and name and returns the provider's integer result.
 */
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class ProductGroupController
    {
        public List<ProductGroupInfo> ProductGroups_List(int PortalId, int ModuleId)
        {
            return CBO.FillCollection<ProductGroupInfo>(DataProvider.Instance().ProductGroup_List(PortalId, ModuleId));
        }

        public string ProductGroups_ListJSON(int PortalId, int ModuleId)
        {
            return JSON.ConvertFromListToJSON(ProductGroups_List(PortalId, ModuleId), null);
        }

        public int ProductGroups_Save(ProductGroupInfo g)
        {
            return DataProvider.Instance().ProductGroup_Save(g.ProductGroupId, g.PortalId, g.ModuleId, g.GroupName);
        }
    }
}
