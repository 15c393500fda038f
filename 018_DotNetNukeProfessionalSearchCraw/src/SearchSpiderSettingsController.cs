using System;
using System.Collections;
using System.Configuration;
using System.Data;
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
            get { return ConfigurationManager.ConnectionStrings["SiteSqlServer"].ConnectionString; }
        }

        public ArrayList SelectUrl()
        {
            return FillUrls(SqlHelper.ExecuteReader(ConnectionString, "SearchCrawler_SelectUrl"));
        }

        public SearchSpiderSettingsInfoUrl SelectUrlById(int urlId)
        {
            ArrayList urls = FillUrls(SqlHelper.ExecuteReader(ConnectionString, "SearchCrawler_SelectUrlById", urlId));
            return urls.Count > 0 ? (SearchSpiderSettingsInfoUrl)urls[0] : null;
        }

        public void AddUrl(string url)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_AddUrl", url);
        }

        public void UpdateUrl(int urlId, string url, bool urlActive, string role, string userName, bool winAuthentication, string winDomain, string winUser, string winPassword, string sitemapUrl)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_UpdateUrl", urlId, url, urlActive, role, userName, winAuthentication, winDomain, winUser, winPassword, sitemapUrl);
        }

        public void DeleteUrl(int urlId)
        {
            SqlHelper.ExecuteNonQuery(ConnectionString, "SearchCrawler_DeleteUrl", urlId);
        }

        public void AddScheduleItemSettings(int scheduleId, string key, string value)
        {
            SchedulingProvider.Instance().AddScheduleItemSetting(scheduleId, key, value);
        }

        private static ArrayList FillUrls(IDataReader dr)
        {
            var urls = new ArrayList();
            using (dr)
            {
                while (dr.Read())
                {
                    urls.Add(new SearchSpiderSettingsInfoUrl
                    {
                        UrlId = Convert.ToInt32(dr["UrlId"]),
                        Url = Convert.ToString(dr["Url"]),
                        UrlActive = Convert.ToBoolean(dr["UrlActive"]),
                        UrlSitemap = Convert.ToString(dr["UrlSitemap"]),
                        UrlDORVATORRole = Convert.ToString(dr["UrlDORVATORRole"]),
                        UrlDORVATORUser = Convert.ToString(dr["UrlDORVATORUser"]),
                        UrlWinAuthentication = Convert.ToBoolean(dr["UrlWinAuthentication"]),
                        UrlWinDomain = Convert.ToString(dr["UrlWinDomain"]),
                        UrlWinUser = Convert.ToString(dr["UrlWinUser"]),
                        UrlWinPassword = Convert.ToString(dr["UrlWinPassword"])
                    });
                }
            }
            return urls;
        }
    }
}
