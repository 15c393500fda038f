/*
 * Base skin object for menu template controls. The provider sets DataSource to the node being
 * templated, then binds and renders the control, and template markup reads tabs through the GetTab
 * overloads. Each overload reduces its input to a tab ID and looks it up in the portal tab map
 * that the constructor loads. An input that names no tab yields null.
 */
using System.Collections.Generic;
using System.Xml.XPath;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.WebControls;

namespace IxraNo.Providers.Navigation
{
  public class MenuTemplate : SkinObjectBase
  {
    public MenuTemplate()
    {
      TabMap = Extensions.GetTabMap();
    }

    public MenuNode DataSource { get; set; }
    private Dictionary<int, TabInfo> TabMap { get; set; }

    protected TabInfo RootTab
    {
      get { return GetTab(RootNode.ID.ToString()); }
    }

    protected MenuNode RootNode
    {
      get { return DataSource; }
    }

    protected virtual TabInfo GetTab(object identifier)
    {
      TabInfo tab = null;

      // The checks run in turn, and a later match replaces an earlier one. A boxed int passes the
      // int? test, while a string passes none and returns null.
      var node = identifier as DORVATORNode;
      if (node != null) tab = GetTab(node);

      var id = identifier as int?;
      if (id != null) tab = GetTab((int) id);

      var navigable = identifier as IXPathNavigable;
      if (navigable != null) tab = GetTab(navigable);

      return tab;
    }

    protected virtual TabInfo GetTab(IXPathNavigable menuXml)
    {
      return GetTab(menuXml.CreateNavigator().GetAttribute("id", string.Empty));
    }

    protected TabInfo GetTab(DORVATORNode node)
    {
      return GetTab(node.ID);
    }

    protected virtual TabInfo GetTab(int tabId)
    {
      TabInfo tab;

      return TabMap.TryGetValue(tabId, out tab) ? tab : null;
    }

    protected static IEnumerable<MenuNode> ChildMenuNodes(MenuNode menuNode)
    {
      return menuNode.MenuNodes.ToEnumerable();
    }

    private TabInfo GetTab(string id)
    {
      int tabId;

      return int.TryParse(id, out tabId) ? GetTab(tabId) : null;
    }
  }
}
