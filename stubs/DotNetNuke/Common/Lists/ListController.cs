// Stand-in for the platform's ListController: lists and their entries from the Lists table.
using System.Collections.Generic;
using System.Data;
using DotNetNuke.Data;

namespace DotNetNuke.Common.Lists
{
    public partial class ListController
    {
        /// <summary>
        /// The parentKey argument is ignored here and in GetListEntryInfoItems, so child lists are
        /// not narrowed to a parent as they are in the platform.
        /// </summary>
        public ListInfoCollection GetListInfoCollection(string listName, string parentKey, int portalId)
        {
            ListInfoCollection lists = new ListInfoCollection();
            using (IDataReader dr = DataProvider.Instance().Query("SELECT ListName, PortalID, COUNT(*) AS EntryCount FROM Lists GROUP BY ListName, PortalID ORDER BY ListName"))
            {
                while (dr.Read())
                {
                    string name = dr.GetString(0);
                    int portal = dr.GetInt32(1);
                    if ((string.IsNullOrEmpty(listName) || listName == name) && (portal == portalId || portal == -1))
                    {
                        lists.Add(new ListInfo { Name = name, Key = name, PortalID = portal == -1 ? portalId : portal, EntryCount = System.Convert.ToInt32(dr["EntryCount"]) });
                    }
                }
            }
            return lists;
        }

        public IEnumerable<ListEntryInfo> GetListEntryInfoItems(string listName, string parentKey)
        {
            List<ListEntryInfo> entries = new List<ListEntryInfo>();
            using (IDataReader dr = DataProvider.Instance().Query("SELECT EntryID, ListName, Value, Text, ParentID, SortOrder, PortalID FROM Lists WHERE ListName = @p0 ORDER BY SortOrder, Text", listName))
            {
                while (dr.Read())
                {
                    entries.Add(new ListEntryInfo { EntryID = dr.GetInt32(0), ListName = dr.GetString(1), Value = dr.GetString(2), Text = dr.GetString(3), ParentID = dr.GetInt32(4), SortOrder = dr.GetInt32(5), PortalID = dr.GetInt32(6) });
                }
            }
            return entries;
        }
    }
}
