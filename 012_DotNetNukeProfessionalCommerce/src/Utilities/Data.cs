/*
 * Maps a data record's column names to their ordinals and caches the map for 30 minutes under a
 * key the caller supplies, so later readers of the same query skip building it again.
 */
#region Usings

using System;
using System.Collections.Generic;
using System.Data;

using DotNetNuke.Services.Mobile;

using DataCache = DotNetNuke.Common.Utilities.DataCache;

#endregion

namespace DotNetNuke.Professional.Commerce.Utilities
{
    /// <summary>
    /// A class for data utility functions.
    /// </summary>
    public class Data
    {
        public static Dictionary<string, int> GetColumns(IDataRecord dr, string cachekey)
        {
            // first check the cache
            object obj = DataCache.GetCache(cachekey);

            // A cached map is returned without checking dr, so each cache key must stand for
            // exactly one column layout.
            if (obj != null)
            {
                return (Dictionary<string, int>)obj;
            }

            // create the new dictionary
            var cols = new Dictionary<string, int>();

            string colName = string.Empty;
            for (int i = 0; i <= dr.FieldCount - 1; i++)
            {
                colName = dr.GetName(i);
                // A repeated column name keeps its first ordinal: the columns Id, Name, Id give
                // {Id:0, Name:1}.
                if (!cols.ContainsKey(colName))
                {
                    cols.Add(dr.GetName(i), i);
                }
            }

            // save in cache
            DataCache.SetCache(cachekey, cols, DateTime.Now.AddMinutes(30));

            return cols;
        }
    }
}
