/*
 * Wraps stored procedures on the site database, reached through the SiteSqlServer connection
 * string, and passes settings on to the scheduling provider. CBO maps the list and single-row
 * reads onto SearchSpiderSettingsInfoUrl, and the writes return nothing.
 */
using System.Collections;
using System.Configuration;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Scheduling;
using Microsoft.ApplicationBlocks.Data;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// Reads and writes the crawler's URL list (table SearchCrawler_Url) and hands the crawler's
    /// settings on to its schedule item.
    /// </summary>
    public class SearchSpiderSettingsController
    {
        private static string ConnectionString
        {
            // Read on each access; a missing SiteSqlServer entry makes the indexer return null and
            // this access throw.
            get { return ConfigurationManager.ConnectionStrings["SiteSqlServer"].ConnectionString; }
        }

        public ArrayList SelectUrl()
        {
            return CBO.FillCollection(SqlHelper.ExecuteReader(ConnectionString, "SearchCrawler_SelectUrl"), typeof(SearchSpiderSettingsInfoUrl));
        }

        public SearchSpiderSettingsInfoUrl SelectUrlById(int urlId)
        {
            // IndexUrlHelper checks the result for null, which is what it gets when no row comes
            // back.
            return CBO.FillObject<SearchSpiderSettingsInfoUrl>(SqlHelper.ExecuteReader(ConnectionString, "SearchCrawler_SelectUrlById", urlId));
        }

        public void AddUrl(string url)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_AddUrl", url);
        }

        public void UpdateUrl(int urlId, string url, bool urlActive, string role, string userName, bool winAuthentication, string winDomain, string winUser, string winPassword, string sitemapUrl)
        {
            // Arguments are passed by position, so their order must match the procedure's
            // parameter order.
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_UpdateUrl", urlId, url, urlActive, role, userName, winAuthentication, winDomain, winUser, winPassword, sitemapUrl);
        }

        public void DeleteUrl(int urlId)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_DeleteUrl", urlId);
        }

        public void AddScheduleItemSettings(int scheduleId, string key, string value)
        {
            // Delegates to the current scheduling provider, storing the key and value under the
            // given schedule id.
            SchedulingProvider.Instance().AddScheduleItemSetting(scheduleId, key, value);
        }
    }
}
