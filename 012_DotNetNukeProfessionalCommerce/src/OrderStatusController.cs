/*
 * Reads and writes a module's order statuses through the data provider, one provider call per
 * method. Lists come back as OrderStatusInfo objects, or as a JSON array built from them with no
 * currency. A single status is filled from its reader and serialized; if that fill yields null,
 * the text is "null". Saving passes the status's fields and returns the provider's integer result.
 */
using System.Collections.Generic;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    public class OrderStatusController
    {
        public List<OrderStatusInfo> OrderStatus_List(int PortalId, int ModuleId)
        {
            return CBO.FillCollection<OrderStatusInfo>(DataProvider.Instance().OrderStatus_List(PortalId, ModuleId));
        }

        public string OrderStatus_ListJSON(int PortalId, int ModuleId)
        {
            return JSON.ConvertFromListToJSON(OrderStatus_List(PortalId, ModuleId), null);
        }

        public string OrderStatus_GetJSON(int PortalId, int OrderStatusId)
        {
            return JSON.ConvertFromObjectToJSON(CBO.FillObject(DataProvider.Instance().OrderStatus_Get(PortalId, OrderStatusId), typeof(OrderStatusInfo)));
        }

        public int OrderStatus_Save(OrderStatusInfo s)
        {
            return DataProvider.Instance().OrderStatus_Save(s.PortalId, s.ModuleId, s.OrderStatusId, s.DisplayText);
        }

        public void OrderStatus_Delete(int PortalId, int OrderStatusId)
        {
            DataProvider.Instance().OrderStatus_Delete(PortalId, OrderStatusId);
        }
    }
}
