using System.Collections;
using System.Configuration;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.DocumentLibrary;
using Microsoft.ApplicationBlocks.Data;

namespace DotNetNuke.Professional.SearchCrawler.SearchSpider
{
    /// <summary>
    /// The crawler's reads from the Document Library's tables.
    /// </summary>
    public class DLIntegrationController
    {
        /// <summary>
        /// Documents of a folder and of all its subfolders.
        /// </summary>
        public ArrayList SelectDocumentByFolderIDAllLevels(int folderId)
        {
            return CBO.FillCollection(SqlHelper.ExecuteReader(ConfigurationManager.ConnectionStrings["SiteSqlServer"].ConnectionString,
                "dl_SelectDocumentByFolderIDAllLevels", folderId), typeof(DocumentLibraryInfoDocument));
        }
    }
}
