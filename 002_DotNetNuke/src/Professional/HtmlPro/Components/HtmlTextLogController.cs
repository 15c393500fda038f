/*
 * Reads and writes HTML text version log entries through DataProvider, mapping reader rows onto
 * HtmlTextLogInfo objects.
 */
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Framework;
using DotNetNuke.Entities.Users;
using DotNetNuke.Modules.HtmlPro;

namespace DotNetNuke.Professional.HtmlPro.Components
{
    public class HtmlTextLogController
    {
        #region Public Methods

        public ArrayList GetHtmlTextLog(int ItemID)
        {
            return CBO.FillCollection(DataProvider.Instance().GetHtmlTextLog(ItemID), typeof(HtmlTextLogInfo));
        }     

        public void AddHtmlTextLog(HtmlTextLogInfo objHtmlTextLog)
        {
            // The creator is always the current user from the user controller, not a value taken
            // from objHtmlTextLog.
            DataProvider.Instance().AddHtmlTextLog(objHtmlTextLog.ItemID, objHtmlTextLog.StateID, objHtmlTextLog.Comment, objHtmlTextLog.Approved, ServiceLocator<IUserController, UserController>.Instance.GetCurrentUserInfo().UserID);
        }     
        #endregion
    }
}
