/*
 * Navigation provider that renders selected menu subtrees through user controls instead of nested
 * menu items. When the base provider binds an empty menu, the provider checks each node that has
 * children. If that node's tab header has a menuTemplate meta tag, a MenuTemplate control renders
 * the children into one HTML node that replaces them. A stylesheet link for the node is also added
 * to the page header.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Xml.XPath;
using DotNetNuke.Common;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Entities.Users;
using DotNetNuke.NavigationControl;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.UI.Skins;
using DotNetNuke.UI.WebControls;
using DotNetNuke.Framework.Providers;
using Exceptions = DotNetNuke.Services.Exceptions.Exceptions;

namespace IxraNo.Providers.Navigation 
{
  public class TemplatedDORVATORMenuNavigationProvider : DORVATORMenuNavigationProvider
  {
    #region Constants

    const string providerPathAttributeName = "providerPath";
    const string templateAttributeName = "templateName";
    const string defaultTemplateControlName = "Default";
    /// <summary>
    /// This name keeps its ".ascx" because it is loaded directly, while the other template names
    /// get ".ascx" appended when loaded.
    /// </summary>
    const string errorTemplateControlName = "Error.ascx";
    /// <summary>
    /// This pattern matches a self-closing meta tag named menuTemplate; its content becomes the
    /// "template" group. The pattern for menuCSS below works the same way.
    /// </summary>
    const string identificationPattern = @"<\s*meta\s+name\s*=\s*""menuTemplate""\s+content\s*=\s*""(?<template>[^""]*?)""\s*/\s*>";
    const string cssIdentificationPattern = @"<\s*meta\s+name\s*=\s*""menuCSS""\s+content\s*=\s*""(?<template>[^""]*?)""\s*/\s*>";

    #endregion

    public TemplatedDORVATORMenuNavigationProvider()
    {
      var providerConfiguration = ProviderConfiguration.GetProviderConfiguration("navigationControl");
      // First throws if no "navigationControl" provider entry has a Type that begins with this
      // class's full name.
      var navigationProvider = providerConfiguration.Providers.Values.Cast<Provider>().First(innerProvider => innerProvider.Type.StartsWith(GetType().FullName, StringComparison.OrdinalIgnoreCase));

      ProviderPath = navigationProvider.Attributes[providerPathAttributeName];
      // The configured template name is relative to providerPath; without it this property stays
      // null.
      ProviderTemplateName = navigationProvider.Attributes[templateAttributeName] != null ? ProviderPath + navigationProvider.Attributes[templateAttributeName] : null;
      Tabs = Extensions.GetTabMap();
    }

    #region Properties

    private Dictionary<int, TabInfo> Tabs { get; set; }
    protected string ProviderTemplateName { get; set; }
    protected string ProviderPath { get; set; }

    private string SkinTemplateName
    {
      get
      {
        // SingleOrDefault throws if the skin declares the templateName attribute more than once.
        var attribute = CustomAttributes.SingleOrDefault(attr=> attr.Name == templateAttributeName);
        return attribute != null ? PortalSettings.ActiveTab.SkinPath + attribute.Value : null;
      }
    }

    #endregion

    #region DORVATORMenuNavigationProvider Overrides

    /// <summary>
    ///   Binding the Menu to its data source
    /// </summary>
    public override void Bind(DORVATORNodeCollection objNodes)
    {
      // This value is read before base.Bind fills the menu, so templating runs only on the binding
      // that starts from an empty menu.
      var bindingMenu = Menu.MenuNodes.IsEmpty();
      base.Bind(objNodes);
      
      if (bindingMenu)
      {
        // The default template is chosen in this order: the skin attribute, then the provider
        // attribute, then ProviderPath plus "Default". GetByNode may return null for a node, and
        // IsTemplatedMenu treats a null tab as not templated.
        var defaultTemplateName = Globals.ResolveUrl((SkinTemplateName ?? ProviderTemplateName) ?? ProviderPath + defaultTemplateControlName);
        
        Menu.AsPreorderEnumerable()
            .Where(node => !node.MenuNodes.IsEmpty())
            .Where(node => Tabs.GetByNode(node).IsTemplatedMenu(identificationPattern))
            .ForEach(node =>
              {
                var tab = Tabs.GetByNode(node);
                CreateTemplatedMenu(node, tab.GetCustomTemplateName(identificationPattern, ProviderPath) ?? defaultTemplateName);
                // The CSS path falls back to the same default, so a default template at
                // "x/Default" gets the stylesheet "x/Default.css".
                CreateCssLink(tab.GetCustomTemplateName(cssIdentificationPattern, ProviderPath) ?? defaultTemplateName);
              });
      }
    }

    #endregion

    #region Utility methods

    /// <summary>
    /// Creates a link to a CSS stylesheet
    /// </summary>
    protected virtual void CreateCssLink(string cssName)
    {
      // The ID is derived from the path, so a stylesheet shared by several nodes is linked only
      // once per page header.
      var linkName = Globals.CreateValidID(cssName);

      if (Menu.Page.Header.FindControl(linkName) == null)
          {
              var link = new HtmlLink();

              link.ID = linkName;
              link.Href = cssName + ".css";
              link.Attributes["rel"] = "stylesheet";
              link.Attributes["type"] = "text/css";
              Menu.Page.Header.Controls.Add(link);
          }
    }

    /// <summary>
    /// Collapses a navigational subtree into a templated set of HTML
    /// </summary>
    protected virtual void CreateTemplatedMenu(MenuNode rootNode, string templateName)
    {
      // The HTML is rendered before the descendants are removed because the template binds to this
      // node's children.
      var sb = GenerateTemplatedMenuHtml(templateName, rootNode);
      var templatedMenuRootNode = new MenuNode {Text = sb, ClickAction = eClickAction.NoAction};

      rootNode.RemoveDescendants();
      rootNode.MenuNodes.Add(templatedMenuRootNode);
    }

    private string GenerateTemplatedMenuHtml(MenuTemplate templateControl, MenuNode rootNode)
    {
      using (var sw = new StringWriter(CultureInfo.CurrentCulture) {NewLine = string.Empty})
      using (var textWriter = new HtmlTextWriter(sw, string.Empty) {NewLine = string.Empty})
      {
        // The control is added to the provider's control tree before DataBind and RenderControl
        // run.
        Controls.Add(templateControl);
        templateControl.DataSource = rootNode;
        templateControl.DataBind();
        templateControl.RenderControl(textWriter);

        // Any newline left after rendering is replaced by a space, so the menu text is one line.
        return sw.ToString().Replace(Environment.NewLine, " ");
      }
    }

    private string GenerateTemplatedMenuHtml(string templateControlName, MenuNode rootNode)
    {
      Control templateControl;
      try
      {
        templateControl = LoadControl(templateControlName + ".ascx");
      }
      catch (HttpException exception)
      {
        Exceptions.LogException(exception);

        // Superusers see the load exception rethrown, while other users get the provider's
        // Error.ascx instead. The cast below throws if the loaded control does not derive from
        // MenuTemplate.
        if (!UserController.GetCurrentUserInfo().IsSuperUser)
          templateControl = LoadControl(ProviderPath + errorTemplateControlName);
        else
          throw;
      }

      return GenerateTemplatedMenuHtml((MenuTemplate) templateControl, rootNode);
    }

    #endregion
  }
}
