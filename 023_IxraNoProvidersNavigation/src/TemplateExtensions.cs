/*
 * Reads menu settings from a tab's PageHeadText using a caller-supplied pattern whose "template"
 * group holds the value. GetCustomTemplateName turns that value into a path. It returns null when
 * the tab is null, nothing matches or the value is empty.
 */
using System.Text.RegularExpressions;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;

namespace IxraNo.Providers.Navigation
{
  internal static class TemplateExtensions
  {
    public static bool IsTemplatedMenu(this TabInfo tab, string identificationPattern)
    {
      return tab != null && Regex.IsMatch(tab.PageHeadText, identificationPattern, RegexOptions.IgnoreCase);
    }

    public static string GetCustomTemplateName(this TabInfo tab, string identificationPattern, string providerPath)
    {
      var match = tab != null
        ? Regex.Match(tab.PageHeadText, identificationPattern, RegexOptions.IgnoreCase | RegexOptions.ExplicitCapture)
        : null;

      return match != null && match.Success
             && match.Groups["template"] != null && !string.IsNullOrEmpty(match.Groups["template"].Value)
        ? ResolveTemplateUrl(match.Groups["template"].Value, providerPath)
        : null;
    }

    private static string ResolveTemplateUrl(string customTemplateName, string providerPath)
    {
      string templateUrl;
      // An optional "skin:" or "portal:" prefix chooses the base path. "skin:menus/Top" becomes
      // the active tab's SkinPath plus "menus/Top", and "portal:x" becomes HomeDirectory plus "x".
      // A name without a prefix is appended to providerPath.
      var inlineMatch = Regex.Match(customTemplateName, @"^(?:(?<pathType>skin|portal):)?(?<template>.*)",
        RegexOptions.IgnoreCase);

      var pathType = inlineMatch.Groups["pathType"].Value;
      var template = inlineMatch.Groups["template"].Value;

      if (pathType.Equals("skin", System.StringComparison.OrdinalIgnoreCase))
        templateUrl = PortalController.GetCurrentPortalSettings().ActiveTab.SkinPath + template;

      else if (pathType.Equals("portal", System.StringComparison.OrdinalIgnoreCase))
        templateUrl = PortalController.GetCurrentPortalSettings().HomeDirectory + template;

      else
        templateUrl = providerPath + template;

      // Every ".." is removed, so "a/../b" becomes "a//b".
      return templateUrl.Replace("..", string.Empty);
    }
  }
}
