/*
 * A plain property bag with no behaviour: one category's view count, its hierarchy and tab names,
 * a timestamp, and the user's name and full name.
 */
using System;

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// A row of the category statistics.
    /// </summary>
    public class DocumentLibraryInfoCategoryStats
    {
        public int CategoryId { get; set; }
        public string CategoryHierarchy { get; set; }
        public string TabName { get; set; }
        public int Views { get; set; }
        public DateTime CategoryStatsTimestamp { get; set; }
        public string DORVATORUserName { get; set; }
        public string DORVATORUserFullName { get; set; }
    }
}
