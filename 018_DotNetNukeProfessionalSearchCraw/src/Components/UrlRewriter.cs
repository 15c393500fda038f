/*
 * Turns a friendly URL into its DotNetNuke Default.aspx form. RewriteUrl first tries the
 * configured rewriter rules in order. On the first match, it builds the destination from the
 * rule's SendTo, then adds name/value pairs taken from the match's second group, then adds the
 * original query pairs whose keys are not yet present. Without a matching rule, it grows the host
 * and path one segment at a time until a prefix is a portal alias. It then maps the rest to a tab
 * ID by tab path, or to the login, register, terms or privacy controls, or else returns the
 * original absolute URI.
 */
using System;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Tabs;
using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
namespace DotNetNuke.Professional.SearchCrawler.SearchSpider.Components
{
    /// <summary>
    /// URL rewriting suitable for a DORVATOR installation.
    /// </summary>
    public class UrlRewriter
    {
        /// <summary>
        /// oUri must be absolute, since AbsoluteUri is read at once.
        /// </summary>
        public static string RewriteUrl(Uri oUri)
        {
            string sUrl = oUri.AbsoluteUri;

            // The port is appended only when it is not the scheme's default port.
            string sGoTo = oUri.Scheme + "://" + oUri.Host + (!oUri.IsDefaultPort ? ":" + oUri.Port : "") + Common.Globals.ApplicationPath;
            string sDestinyUrl = "";
            string params2 = "";
            if (oUri.Query != "")
            {
                // The query is kept in params2 without its '?' and is removed from sUrl, so rule
                // patterns are matched against the query-free URL only.
                params2 = oUri.Query.TrimStart('?');
                sUrl = sUrl.Replace(oUri.Query, "");
            }
            RewriterRuleCollection exceptions = RewriterConfiguration.GetConfig().Rules;
            int iFoundRewrite = -1;
            for (int ruleCounter = 0; ruleCounter <= exceptions.Count - 1; ruleCounter++)
            {
                // Each rule's LookFor is resolved against sGoTo (the scheme, host, any non-default
                // port and the application path). It is anchored with ^ and $, so it must match
                // the whole query-free URL, and case is ignored.
                string pattern = "^" + RewriterUtils.ResolveUrl(sGoTo, exceptions[ruleCounter].LookFor) + "$";
                System.Text.RegularExpressions.Regex rewriteRegex = new System.Text.RegularExpressions.Regex(pattern, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
                if (rewriteRegex.IsMatch(sUrl))
                {
                    // The destination is the rule's SendTo with its group references filled from
                    // sUrl, resolved against the same base.
                    sDestinyUrl = RewriterUtils.ResolveUrl(sGoTo, rewriteRegex.Replace(sUrl, exceptions[ruleCounter].SendTo));

                    System.Text.RegularExpressions.Match matches = rewriteRegex.Match(sUrl);
                    // Group 2, when non-empty, is read as slash-separated name/value pairs. For
                    // example, "/tabid/5/mid/7" splits into "", "tabid", "5", "mid", "7", and with
                    // j starting at 1 the loop appends tabid=5 and mid=7.
                    string group2 = matches.Groups[2].Value;
                    if (group2.Trim().Length > 0)
                    {
                        group2 = group2.Replace("\\", "/");
                        string[] sParams = group2.Split('/');
                        for (int j = 1; j <= sParams.Length - 1; j++)
                        {
                            // Segments that contain .aspx are never used as names.
                            if (sParams[j].ToLower().IndexOf(".aspx") == -1)
                            {
                                string prm = sParams[j].Trim();
                                if (prm.Length > 0)
                                {
                                    // A name already present in the destination as ?name= or
                                    // &name= (compared lowercased) is not added again.
                                    if (sDestinyUrl.ToLower().IndexOf("?" + prm.ToLower() + "=") == -1 && sDestinyUrl.ToLower().IndexOf("&" + prm.ToLower() + "=") == -1)
                                    {
                                        string paramSeparator;
                                        if (sDestinyUrl.IndexOf("?") != -1)
                                        {
                                            paramSeparator = "&";
                                        }
                                        else
                                        {
                                            paramSeparator = "?";
                                        }
                                        sDestinyUrl += paramSeparator + prm;
                                        string prmValue = "";
                                        // The next segment is consumed as the value; a name in the
                                        // final position is appended without =value.
                                        if (j < sParams.Length - 1)
                                        {
                                            j++;
                                            if (sParams[j].Trim() != "")
                                                prmValue = sParams[j].Trim();
                                        }
                                        if (prmValue.Length > 0) sDestinyUrl += "=" + prmValue;
                                    }
                                }
                            }
                        }
                    }
                    // Only the first matching rule is applied.
                    iFoundRewrite = ruleCounter;
                    break;
                }
            }
            // Original query pairs are appended after the rule-derived ones unless their key is
            // already there. For example, a destination ending in ?tabid=5 with query tabid=9&x=1
            // gains only &x=1. This result is used only when a rule matched.
            if (params2 != "")
            {
                string[] qs = params2.Split('&');
                for (int i = 0; i <= qs.Length - 1; i++)
                {
                    string key = qs[i];
                    // A pair without '=' uses its whole text as the key.
                    if (key.IndexOf("=") != -1)
                        key = key.Substring(0, key.IndexOf("="));
                    if (sDestinyUrl.ToLower().IndexOf("?" + key.ToLower() + "=") == -1 && sDestinyUrl.ToLower().IndexOf("&" + key.ToLower() + "=") == -1)
                    {
                        if (sDestinyUrl.IndexOf("?") != -1)
                        {
                            sDestinyUrl = sDestinyUrl + "&" + qs[i];
                        }
                        else
                        {
                            sDestinyUrl = sDestinyUrl + "?" + qs[i];
                        }
                    }
                }
            }
            if (iFoundRewrite != -1)
            {
                // A SendTo beginning with ~ is resolved against the base once more.
                if (exceptions[iFoundRewrite].SendTo.StartsWith("~"))
                    return RewriterUtils.ResolveUrl(sGoTo, sDestinyUrl);
                else
                    return sDestinyUrl;
            }
            else
            {

                string sHostPath;
                // The port joins the host path only when UsePortNumber is true, and then only if
                // it is not 80 for a non-https scheme or not 443 for https; && binds tighter than
                // || in that test.
                if (Common.Globals.UsePortNumber())
                {
                    if (oUri.Port != 80 && oUri.Scheme != "https" || oUri.Port != 443 && oUri.Scheme == "https")
                    {
                        sHostPath = oUri.Host + ":" + oUri.Port + oUri.LocalPath;
                    }
                    else
                    {
                        sHostPath = oUri.Host + oUri.LocalPath;
                    }
                }
                else
                {
                    //no port number
                    sHostPath = oUri.Host + oUri.LocalPath;
                }
                
                // The host path is matched against portal aliases by a growing prefix:
                // "h/app/page.aspx" tries "h", then "h/app", then "h/app/page.aspx". A prefix that
                // is an alias but yields no rewrite lets the loop go on to longer prefixes.
                string[] urlParts = sHostPath.Split('/');
                string sToMatch = "";
                if (urlParts.Length > 0)
                {
                    foreach (string urlPart in urlParts)
                    {
                        if (sToMatch == "")
                        {
                            sToMatch = urlPart;
                        }
                        else
                        {
                            sToMatch = sToMatch + "/" + urlPart;
                        }
                        var portalByAlias = PortalAliasController.GetPortalAliasInfo(sToMatch);
                        if (portalByAlias != null)
                        {
                            int iPortal = portalByAlias.PortalID;
                            string sRealUrl = sHostPath;
                            if (sRealUrl.StartsWith(sToMatch))
                            {
                                // sRealUrl becomes the remainder after the alias, e.g.
                                // "/page.aspx" for alias "h/app".
                                sRealUrl = sHostPath.Remove(0, sToMatch.Length);
                            }
                            // A remainder of exactly "/default.aspx" returns the URL as given.
                            if (sRealUrl == "/" + "Default.aspx".ToLower())
                            {
                                return oUri.AbsoluteUri;
                            }
                            // Tab paths use double slashes and no extension, so "/about/team.aspx"
                            // is looked up as "//about//team".
                            int iTab = TabController.GetTabByTabPath(iPortal, sRealUrl.Replace("/", "//").Replace(".aspx", ""), Null.NullString);
                            // A found tab yields Default.aspx?TabID=n, with the original query
                            // appended after &.
                            if (iTab != Null.NullInteger)
                            {
                                if (oUri.Query != "")
                                {
                                    return sGoTo + "/Default.aspx?TabID=" + iTab + "&" + oUri.Query.TrimStart('?');
                                }
                                else
                                {
                                    return sGoTo + "/Default.aspx?TabID=" + iTab;
                                }
                            }

                            // Before the fixed page names are compared, the remainder is
                            // lowercased and any text from '?' onward is dropped.
                            sRealUrl = sRealUrl.ToLower();
                            if (sRealUrl.IndexOf('?') != -1)
                            {
                                sRealUrl = sRealUrl.Substring(0, sRealUrl.IndexOf('?'));
                            }
                            if (sRealUrl == "/login.aspx")
                            {

                                var portalController = new PortalController();
                                PortalInfo oPortal = portalController.GetPortal(iPortal);
                                // The portal's own login tab is used when it is set and accepted
                                // by ValidateLoginTabID. Otherwise the login control is addressed
                                // with portalid and ctl=login.
                                if (oPortal.LoginTabId > Null.NullInteger && Globals.ValidateLoginTabID(oPortal.LoginTabId))
                                {
                                    if (oUri.Query != "")
                                    {
                                        return sGoTo + "/Default.aspx?TabID=" + oPortal.LoginTabId + "&" + oUri.Query.TrimStart('?');
                                    }
                                    else
                                    {
                                        return sGoTo + "/Default.aspx?TabID=" + oPortal.LoginTabId;
                                    }
                                }
                                else
                                {
                                    if (oUri.Query != "")
                                    {
                                        return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=login&" + oUri.Query.TrimStart('?');
                                    }
                                    else
                                    {
                                        return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=login";
                                    }
                                }
                            }

                            // Register, terms and privacy pages each map to a ctl parameter on the
                            // portal's Default.aspx, keeping any original query.
                            if (sRealUrl == "/register.aspx")
                            {
                                if (oUri.Query != "")
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Register&" + oUri.Query.TrimStart('?');
                                }
                                else
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Register";
                                }
                            }

                            if (sRealUrl == "/terms.aspx")
                            {
                                if (oUri.Query != "")
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Terms&" + oUri.Query.TrimStart('?');
                                }
                                else
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Terms";
                                }
                            }
                            if (sRealUrl == "/privacy.aspx")
                            {
                                if (oUri.Query != "")
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Privacy&" + oUri.Query.TrimStart('?');
                                }
                                else
                                {
                                    return sGoTo + "/Default.aspx?portalid=" + iPortal + "&ctl=Privacy";
                                }
                            }


                            if (portalByAlias != null)
                            {
                                // As a last resort, every tab is scanned: the lowercased remainder
                                // is converted to tab path form and compared with each non-deleted
                                // tab's lowercased TabPath, and the first equal one wins.
                                sRealUrl = sRealUrl.Replace("/", "//").Replace(".aspx", "");
                                var tabController = new TabController();
                                TabCollection oTabs;
                                // Paths starting with //host are searched among host tabs, fetched
                                // with Null.NullInteger as the portal ID.
                                if (sRealUrl.StartsWith("//host"))
                                {
                                    oTabs = tabController.GetTabsByPortal(Null.NullInteger);
                                }
                                else
                                {
                                    oTabs = tabController.GetTabsByPortal(iPortal);
                                }

                                foreach (System.Collections.Generic.KeyValuePair<int, TabInfo> kvp in oTabs)
                                {
                                    if (!kvp.Value.IsDeleted && kvp.Value.TabPath.ToLower() == sRealUrl)
                                    {
                                        if (oUri.Query != "")
                                        {
                                            return sGoTo + "/Default.aspx?TabID=" + kvp.Value.TabID + "&" + oUri.Query.TrimStart('?');
                                        }
                                        else
                                        {
                                            return sGoTo + "/Default.aspx?TabID=" + kvp.Value.TabID;
                                        }
                                    }
                                }
                            }
                        }

                    }

                }
                else
                {
                    return oUri.AbsoluteUri;
                }
                // No alias prefix produced a rewrite, so the original absolute URI is returned
                // unchanged.
                return oUri.AbsoluteUri;
            }
        }
    }
} 
