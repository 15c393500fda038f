/*
 * Data access for the HTML module's text versions, version log, workflows, workflow state
 * permissions and workflow migration. Each method passes a stored procedure name and its
 * arguments, in order, to the core DotNetNuke data provider, and returns a reader, a scalar or
 * nothing. The static constructor creates one shared instance, which Instance() hands out. Some
 * dates, role IDs and integer IDs are turned into database nulls before they are sent. Readers are
 * returned open, so the caller, such as CBO.FillCollection, owns and consumes them.
 */
using System;
using System.Data;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;
namespace DotNetNuke.Professional.HtmlPro.Components
{
    public class DataProvider
    {
    
        /// <summary>
        /// The single shared instance, created once by the static constructor; every caller of
        /// Instance() gets this same object.
        /// </summary>
        private static readonly DataProvider provider;
    
        static DataProvider()
        {
            provider = new DataProvider();
        }
    
        public static DataProvider Instance()
        {
            return provider;
        }

        #region HtmlText
    
        /// <summary>
        /// Arguments reach the procedure by position, so ModuleID must stay before ItemID. The open
        /// reader is handed back for the caller to read and close.
        /// </summary>
        public virtual IDataReader GetHtmlText(int ModuleID, int ItemID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetHtmlText",ModuleID, ItemID);
        }     

        /// <summary>
        /// IsPublished is passed straight through as a procedure argument. No filtering happens
        /// here, so which row comes back is decided entirely by the procedure.
        /// </summary>
        public virtual IDataReader GetTopHtmlText(int ModuleID, bool IsPublished)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetTopHtmlText",ModuleID, IsPublished);
        }         

        public virtual IDataReader GetAllHtmlText(int ModuleID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetAllHtmlText",ModuleID);
        }     

        /// <summary>
        /// publishDate goes through GetNull, so a placeholder null date is stored as a database
        /// null. The procedure's scalar result is converted to int and returned. Argument order
        /// must match the procedure's parameters.
        /// </summary>
        public virtual int AddHtmlText(int ModuleID, string Content, string Summary, int StateID, bool IsPublished, DateTime publishDate, int CreatedByUserID, int History)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteScalar<int>("AddHtmlText",ModuleID,Content,Summary,StateID,IsPublished,GetNull(publishDate),CreatedByUserID,History);
        }         

        /// <summary>
        /// Dates are handled the same way as in AddHtmlText. Nothing is returned, so the caller
        /// cannot tell from here whether a row changed.
        /// </summary>
        public virtual void UpdateHtmlText(int ItemID, string Content, string Summary, int StateID, bool IsPublished, DateTime publishDate, int LastModifiedByUserID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("UpdateHtmlText",ItemID,Content,Summary,StateID,IsPublished,GetNull(publishDate),LastModifiedByUserID);	
        }     

        public virtual void DeleteHtmlText(int ModuleID, int ItemID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteHtmlText",ModuleID,ItemID);
        }

        #endregion     

        #region HtmlTextLog

        public virtual IDataReader GetHtmlTextLog(int ItemID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetHtmlTextLog",ItemID);
        }     

        /// <summary>
        /// CreatedByUserID is whatever the caller passes; HtmlTextLogController supplies the
        /// current user's ID.
        /// </summary>
        public virtual void AddHtmlTextLog(int ItemID, int StateID, string Comment, bool Approved, int CreatedByUserID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("AddHtmlTextLog",ItemID,StateID,Comment,Approved,CreatedByUserID);	
        }     
        #endregion

        #region Workflow

        public virtual IDataReader GetWorkflows(int PortalID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflows",PortalID);
        }     

        public virtual IDataReader GetWorkflowStates(int WorkflowID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowStates",WorkflowID);
        }     

        public virtual IDataReader GetWorkflowStatePermissions()
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowStatePermissions");
        }     
        public virtual IDataReader GetWorkflowStatePermissionsByStateID(int StateID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowStatePermissionsByStateID",StateID);
        }     

        public virtual int AddWorkflow(int PortalID, string WorkflowName, string Description, bool IsDeleted)
        {
            // Unlike the private date helper, PortalID is nulled through the core provider's own
            // GetNull, so a null-placeholder portal ID is sent as a database null.
            return DotNetNuke.Data.DataProvider.Instance().ExecuteScalar<int>("AddWorkflow", DotNetNuke.Data.DataProvider.Instance().GetNull(PortalID), WorkflowName, Description, IsDeleted);
        }     

        public virtual int AddWorkflowState(int WorkflowID, string StateName, int Order, bool Notify, bool NotifyAdmin, bool IsActive)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteScalar<int>("AddWorkflowState", WorkflowID, StateName, Order, Notify, NotifyAdmin, IsActive);
        }     

        /// <summary>
        /// The procedure's scalar is converted to bool. DeleteWorkflowState does not call this
        /// itself, so any caller that needs the guard must check it first.
        /// </summary>
        public virtual bool CanDeleteWorkFlowState(int StateID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteScalar<bool>("CanDeleteWorkFlowState", StateID);
        }

        public virtual void DeleteWorkflowState(int StateID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteWorkflowState", StateID);
        }

        public virtual IDataReader GetWorkflow(int WorkflowID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflow",WorkflowID);
        }     

        public virtual IDataReader GetWorkflowState(int StateID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowState",StateID);
        }     

        public virtual void UpdateWorkflow(int WorkflowID, String WorkflowName, String Description, bool IsDeleted)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("UpdateWorkflow",WorkflowID, WorkflowName, Description, IsDeleted);	
        }     

        public virtual void UpdateWorkflowState(int StateID, string StateName, int Order, bool Notify, bool NotifyAdmin, bool IsActive)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("UpdateWorkflowState",StateID, StateName, Order, Notify, NotifyAdmin, IsActive);	
        }     

        /// <summary>
        /// Maps a role ID of -4 to DBNull.Value and any other value to the boxed ID. The test
        /// compares the decimal string, so -4 is the only value nulled. Both workflow state
        /// permission writers use it.
        /// </summary>
        private Object GetRoleNull(int RoleID)
        {
            return (RoleID.ToString() == "-4" ? System.DBNull.Value : (object) (RoleID));
        }
        #endregion     

        #region WorkflowPermissions

        public virtual IDataReader GetPermissionsByStateID(int StateID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetPermissionsByStateID",StateID);
        }     

        public virtual IDataReader GetWorkflowStatePermission(int WorkflowStatePermissionID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowStatePermission",WorkflowStatePermissionID);
        }     

        public virtual void DeleteWorkflowStatePermissionsByStateID(int StateID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteWorkflowStatePermissionsByStateID",StateID);							
        }     

        public virtual void DeleteWorkflowStatePermissionsByUserID(int userID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteWorkflowStatePermissionsByUserID", userID);
        }

        public virtual void DeleteWorkflowStatePermission(int WorkflowStatePermissionID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteWorkflowStatePermission",WorkflowStatePermissionID);							
        }     

        /// <summary>
        /// The role and user IDs follow different null rules. The role goes through GetRoleNull,
        /// where only -4 becomes null. The user goes through the core provider's GetNull. The
        /// procedure's scalar is returned as int.
        /// </summary>
        public virtual int AddWorkflowStatePermission(int stateID, int permissionID, int roleID, bool allowAccess, int userID, int createdByUserID)
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteScalar<int>("AddWorkflowStatePermission",stateID,permissionID,GetRoleNull(roleID),allowAccess, DotNetNuke.Data.DataProvider.Instance().GetNull(userID), createdByUserID);
        }     

        /// <summary>
        /// portalWorkflowStateID fills the second procedure argument, right after the permission
        /// row ID. Null handling for role and user matches AddWorkflowStatePermission.
        /// </summary>
        public virtual void UpdateWorkflowStatePermission(int WorkflowStatePermissionID, int portalWorkflowStateID, int permissionID, int roleID, bool allowAccess, int userID, int lastModifiedByUserID)
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("UpdateWorkflowStatePermission",WorkflowStatePermissionID,portalWorkflowStateID,permissionID,GetRoleNull(roleID),allowAccess, DotNetNuke.Data.DataProvider.Instance().GetNull(userID),lastModifiedByUserID);	
        }     

        #endregion

        #region WorkflowMigration

        /// <summary>
        /// A single procedure call with no arguments; WorkflowMigrationController.MigrateWorkflows
        /// is what triggers it.
        /// </summary>
        public virtual void MoveHTMLWorkflowsToContentWorkflow()
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("MoveHTMLWorkflowsToContentWorkflow");
        }

        public virtual void DeleteHtmlWorkflowNotifications()
        {
            DotNetNuke.Data.DataProvider.Instance().ExecuteNonQuery("DeleteHtmlWorkflowNotifications");
        }

        /// <summary>
        /// WorkflowMigrationController reads this into WorkflowMigrationTabDetail objects, so the
        /// result columns must line up with that class's properties.
        /// </summary>
        public virtual IDataReader GetWorkflowMigrationTabDetails()
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowMigrationTabDetails");
        }

        /// <summary>
        /// WorkflowMigrationController reads this into WorkflowMigrationMatch objects, so the
        /// result columns must line up with that class's properties.
        /// </summary>
        public virtual IDataReader GetWorkflowMigrationMatches()
        {
            return DotNetNuke.Data.DataProvider.Instance().ExecuteReader("GetWorkflowMigrationMatches");
        }

        #endregion

        #region Private Methods
    
        /// <summary>
        /// Passes DBNull.Value to Null.GetNull as the replacement. A date that Null.GetNull treats
        /// as its null placeholder therefore reaches the database as a null; other dates pass
        /// through as values.
        /// </summary>
        private object GetNull(DateTime dateTime)
        {
        	return DotNetNuke.Common.Utilities.Null.GetNull(dateTime, DBNull.Value);
        }
        #endregion

    }
}
