// Stand-in for the Events module's master controller: which events modules a master module shows.
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Modules.Events.Business
{
    public partial class EventMasterController
    {
        /// <summary>The modules linked to master module moduleId.</summary>
        public ArrayList EventsMasterAssignedModules(int moduleId)
        {
            return CBO.FillCollection(DataProvider.Instance().ExecuteReader("Events_MasterAssignedModules", moduleId), typeof(EventMasterInfo));
        }

        /// <summary>Module subEventId as seen from module moduleId.</summary>
        public EventMasterInfo EventsMasterGet(int moduleId, int subEventId)
        {
            return (EventMasterInfo)CBO.FillObject(DataProvider.Instance().ExecuteReader("Events_MasterGet", moduleId, subEventId), typeof(EventMasterInfo));
        }

        /// <summary>The portal's events modules other than moduleId, as links from moduleId (SubEventID, SubEventTitle).</summary>
        public ArrayList EventsMasterAvailableModules(int portalId, int moduleId)
        {
            return CBO.FillCollection(DataProvider.Instance().ExecuteReader("Events_MasterAvailableModules", portalId, moduleId), typeof(EventMasterInfo));
        }
    }
}
