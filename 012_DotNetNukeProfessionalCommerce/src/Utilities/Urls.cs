/*
 * Builds page URLs through NavigateURL. The overload without a control key also carries over the
 * current request's query string, so a link can change some parameters and keep the rest.
 */
using TabCommon = DotNetNuke.Common;
using DotNetNuke.Entities.Users;
using DotNetNuke.Security.Roles;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Personalization;
using System;
using System.Collections.Generic;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Common;
using System.Web;

namespace DotNetNuke.Professional.Commerce.Utilities
{
    public class Urls
    {
        public static string NavigateUrl(int TabId)
        {
            return DotNetNuke.Common.Globals.NavigateURL(TabId);
        }

        public static string NavigateUrl(int TabId, string ControlKey, params string[] AdditionalParameters)
        {
            string[] strParams = AdditionalParameters;
            return DotNetNuke.Common.Globals.NavigateURL(TabId, ControlKey, strParams);
        }
        
        public static string NavigateUrl(int TabId, params string[] AdditionalParameters)
        {
            // -1 means the current page: tabid is read from the query string, and a missing value
            // converts to 0.
            if (TabId == -1)
            {
                TabId = Convert.ToInt32(HttpContext.Current.Request.QueryString["tabid"]);
            }
            string[] strParams = AdditionalParameters;

            Boolean bAdd;

            // Copies each current query parameter except tabid. A parameter is skipped when a
            // given one has the same name, compared case-insensitively. Language is skipped too,
            // but only when at least one additional parameter was passed, since that test sits
            // inside the inner loop.
            foreach (string key in HttpContext.Current.Request.QueryString.Keys) 
            {
                if (key.ToLowerInvariant() != "tabid".ToLowerInvariant())
                {
                    bAdd = true;
                    foreach (string strKey in AdditionalParameters)
                    {
                        // Each additional parameter must be "name=value". The | and & operators
                        // here do not short-circuit, so index 1 is read for every one, and a
                        // parameter with no '=' throws.
                        if (strKey.Split(Convert.ToChar("="))[0].ToLowerInvariant() == key.ToLowerInvariant() | key.ToLowerInvariant()=="language" | (strKey.Split(Convert.ToChar("="))[0].ToLowerInvariant() == key.ToLowerInvariant() & strKey.Split(Convert.ToChar("="))[1] == "nothing"))
                        {
                            bAdd = false; //If param already is in list don't use the old one
                            break; 
                        }
                    }

                    if(bAdd)
                        strParams = AddParams(string.Format("{0}={1}", key, HttpContext.Current.Request.QueryString[key]), strParams);
                }
            }


            return DotNetNuke.Common.Globals.NavigateURL(TabId, string.Empty, strParams);
        }

        /// <summary>
        /// Puts the new parameter in front. With additional {"a=1"} and query x=1&amp;y=2, the list
        /// becomes {"y=2","x=1","a=1"}.
        /// </summary>
        private static string[] AddParams(string param, string[] currParams)
        {
            string[] outParams = new string[] { param };

            int len = outParams.Length;
            Array.Resize(ref outParams, len + currParams.Length);

            currParams.CopyTo(outParams, len);
            return outParams;
        }
    }
}
