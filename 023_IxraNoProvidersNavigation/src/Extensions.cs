/*
 * Helpers that look up DotNetNuke tabs for menu nodes. GetTabMap loads a portal's tabs, or the
 * current portal's tabs, keyed by tab ID. GetByNode parses a node's ID as that key, and ForEach
 * runs an action on each item.
 */
using System;
using System.Collections.Generic;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.UI.WebControls;

namespace IxraNo.Providers.Navigation
{
  internal static class Extensions
  {
    public static void ForEach<T>(this IEnumerable<T> sequence, Action<T> action)
    {
      foreach (var item in sequence)
        action(item);
    }

    public static TabInfo GetByNode(this Dictionary<int, TabInfo> tabs, DORVATORNode node)
    {
      int tabId;
      TabInfo tab;

      // A node ID that is not an integer, such as "abc", and an ID missing from the map both yield
      // null instead of throwing.
      return int.TryParse(node.ID, out tabId)
        ? tabs.TryGetValue(tabId, out tab)
          ? tab
          : null
        : null;
    }

    public static Dictionary<int, TabInfo> GetTabMap(int portalId)
    {
      return new TabController().GetTabsByPortal(portalId);
    }

    public static Dictionary<int, TabInfo> GetTabMap()
    {
      return GetTabMap(PortalController.GetCurrentPortalSettings().PortalId);
    }
  }
}
