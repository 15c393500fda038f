/*
 * Provides the editing pane for document library categories: add, edit, delete and re-parenting,
 * with per-role view/add/edit/delete/change-security rights. A plain page load only registers the
 * control, hides its panel and queues a startup script with client ids. Later, callbacks on the
 * Anthem-marked BindData or UpdateCategory methods, or on the Update, Delete and Cancel buttons,
 * do the work. Each of these runs SetupIsCallback so the panel is shown and re-rendered. The ids,
 * portal and resource file live in ViewState, so BindData must run before any button handler can
 * act on the right category. Results reach the browser as queued script calls that update the
 * tree, hide the pane or show an error.
 */
#region Usings

using System;
using System.Collections;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.UI.HtmlControls;

using DotNetNuke;

using DotNetNuke.Common.Utilities;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Security.Roles;
using DotNetNuke.UI.Modules;
using DotNetNuke.Instrumentation;

using Manager = DotNetNuke.Professional.Anthem.Manager;

#endregion

namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// User control behind the category edit pane; every lookup and write goes through
    /// DocumentLibraryController and Security, and every message comes from LocalResourceFile.
    /// </summary>
    public class EditCategory : System.Web.UI.UserControl
    {
        /// <summary>
        /// Outer element whose client id is written into g_oDetailPanes[1] by SetupUIJavascript, so
        /// client script can show or hide the pane by index.
        /// </summary>
        protected HtmlGenericControl divEditCategory;
        /// <summary>
        /// Panel holding the whole form; SetupUIFirstLoad hides it on each load and only
        /// SetupIsCallback makes it visible again and re-renders it.
        /// </summary>
        protected DotNetNuke.Professional.Anthem.Panel pnlDL;
        protected Label CategoryName;
        protected Label CategoryNameHelp;
        protected TextBox txtCategoryName;
        protected Label CategoryParent;
        protected Label CategoryParentHelp;
        /// <summary>
        /// Parent picker whose item values are category ids: -1 is the lone blank item for a root
        /// category, and 0 marks a category where the user lacks the add right.
        /// </summary>
        protected DropDownList cboCategoryParent;
        protected Label CategoryDirectView;
        protected Label CategoryDirectViewHelp;
        protected CheckBox chxCategoryDirectView;
        protected Label CategoryDirectKey;
        protected Label CategoryDirectKeyHelp;
        protected TextBox txtCategoryDirectKey;
        protected Label CategoryDirectUrl;
        protected Label CategoryDirectUrlHelp;
        protected TextBox txtCategoryDirectUrl;
        protected Label SecurityInherit;
        protected Label SecurityInheritHelp;
        protected CheckBox chxSecurityInherit;
        /// <summary>
        /// Container whose INPUT elements client script disables while the inherit-security box is
        /// checked.
        /// </summary>
        protected Panel pnlSecurity;
        /// <summary>
        /// One row per role from GetDORVATORPortalRoles; cmdUpdate_Click reads each row back
        /// through the controls hidDORVATORRoleName, chxView, chxAdd, chxEdit, chxDelete and
        /// chxChangeSecurity.
        /// </summary>
        protected Repeater repSecurity;
        protected DotNetNuke.Professional.Anthem.LinkButton cmdUpdate;
        protected DotNetNuke.Professional.Anthem.LinkButton cmdCancel;
        /// <summary>
        /// Its onclick is replaced in SetupUI with a confirm prompt that fires the callback itself.
        /// </summary>
        protected DotNetNuke.Professional.Anthem.LinkButton cmdDelete;
        protected Label lblTitle;
        protected Literal CategoryGeneralSettings;
        protected Literal CategoryDirectViewSettings;
        protected Literal CategorySecuritySettings;
        /// <summary>
        /// Shown only when the user has the changesecurity right; cmdUpdate_Click treats its
        /// Visible value as permission to write security settings.
        /// </summary>
        protected Panel pnSecuritySettings;

        /// <summary>
        /// Reads as true until SetupIsCallback has run once for this control; the value survives
        /// postbacks in ViewState.
        /// </summary>
        protected bool IsFirstCallback
        {
            get
            {
                if (ViewState["IsFC"] == null)
                    return true;
                else
                    return (bool)ViewState["IsFC"];
            }
            set { ViewState["IsFC"] = value; }
        }

        /// <summary>
        /// Null until the host sets it; every Localization.GetString call in this control passes
        /// it, so it must be set before BindData or any button is used.
        /// </summary>
        public string LocalResourceFile
        {
            get
            {
                if (ViewState["LRF"] == null)
                    return null;
                else
                    return (string)ViewState["LRF"];
            }
            set { ViewState["LRF"] = value; }
        }

        /// <summary>
        /// Not kept in ViewState: it is filled by SetupUIJavascript on each non-callback load and
        /// emitted by OnPreRender in the same request.
        /// </summary>
        protected StringBuilder JavaScript
        {
            get;
            set;
        }

        /// <summary>
        /// Id of the category being edited, -1 when none is set, as when BindData is called for an
        /// add. Kept in ViewState so the button handlers act on the category bound last.
        /// </summary>
        protected int CategoryID
        {
            get
            {
                if (ViewState["CId"] == null)
                    return -1;
                else
                    return (int)ViewState["CId"];
            }
            set { ViewState["CId"] = value; }
        }

        /// <summary>
        /// When not -1, the parent picker lists only this category and its descendants instead of
        /// every category in the portal.
        /// </summary>
        public int CategoryIDRelativeRoot
        {
            get
            {
                if (ViewState["CIdRR"] == null)
                    return -1;
                else
                    return (int)ViewState["CIdRR"];
            }
            set { ViewState["CIdRR"] = value; }
        }

        /// <summary>
        /// Parent of the bound category, or of the one being added; -1 marks a root category and
        /// turns off inheritance and direct view in SetupUI.
        /// </summary>
        protected int CategoryParentID
        {
            get
            {
                if (ViewState["CPId"] == null)
                    return -1;
                else
                    return (int)ViewState["CPId"];
            }
            set { ViewState["CPId"] = value; }
        }

        /// <summary>
        /// Portal used for every controller and role query; it reads as 0 until set.
        /// </summary>
        public int PortalId
        {
            get
            {
                if (ViewState["PId"] == null)
                    return 0;
                else
                    return (int)ViewState["PId"];
            }
            set { ViewState["PId"] = value; }
        }

        /// <summary>
        /// Emits the startup script built during OnLoad, but only on full page requests, since
        /// JavaScript is only assigned outside callbacks.
        /// </summary>
        protected override void OnPreRender(System.EventArgs e)
        {
            base.OnPreRender(e);
            if (!Manager.IsCallBack && JavaScript != null)
            {
                // The fixed key "EditCategory" lets the script be registered once per page for
                // this control type.
                Page.ClientScript.RegisterStartupScript(this.GetType(), "EditCategory", JavaScript.ToString());
            }
        }

        /// <summary>
        /// Runs on every request, callbacks included: it registers the control, then hides the
        /// panel so a plain page load shows nothing until a callback binds data.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            try
            {
                Manager.Register(this);
                // Hidden here on every load; handlers that need the form call SetupIsCallback
                // afterwards, which reverses this within the same request.
                SetupUIFirstLoad(false);
                if (!Manager.IsCallBack)
                {
                    // Skipped during callbacks, so JavaScript stays null and OnPreRender registers
                    // nothing.
                    SetupUIJavascript();
                }
            }
            catch (Exception exc) //Module failed to load
            {
                // Any load failure goes to the platform's module load exception handler instead of
                // breaking the page.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        /// <summary>
        /// Shared entry for BindData and the three button handlers: it shows and refreshes the
        /// panel, rebuilds labels and client handlers from the current state, then clears the
        /// first-callback flag.
        /// </summary>
        private void SetupIsCallback()
        {
            SetupUIFirstLoad(true);
            SetupUI();
            if (IsFirstCallback)
                IsFirstCallback = false;
        }

        /// <summary>
        /// With true, the panel is visible, keeps its ViewState and is re-sent after the callback;
        /// with false, all three are turned off.
        /// </summary>
        private void SetupUIFirstLoad(bool bStatus)
        {
            pnlDL.Visible = bStatus;
            pnlDL.EnableViewState = bStatus;
            pnlDL.UpdateAfterCallBack = bStatus;
        }

        /// <summary>
        /// Publishes the control's client id as g_sEditCategoryClientId and stores the pane element
        /// id in slot 1 of g_oDetailPanes, which client script must already define.
        /// </summary>
        private void SetupUIJavascript()
        {
            StringBuilder sJavaScript = new StringBuilder();

            sJavaScript.Append("<script language=\"javascript\">");
            sJavaScript.Append("var g_sEditCategoryClientId = '" + ClientID + "';");
            sJavaScript.Append("g_oDetailPanes[1]='" + divEditCategory.ClientID + "';");
            sJavaScript.Append("</script>");
            JavaScript = sJavaScript;
        }

        /// <summary>
        /// Rebuilds labels, the delete confirmation and the client toggles, and decides whether the
        /// security section shows. It reads CategoryParentID, CategoryID and the checkbox states,
        /// so those must be set before it runs.
        /// </summary>
        private void SetupUI()
        {
            //--- Tag label
            string updateConfirm = "\tif ( confirm('" + Localization.GetString("deleteCategoryConfirm", LocalResourceFile) + "') ){"
                                  + "\t\t\t\tAnthem_FireCallBackEvent(this,event,'" + cmdDelete.ClientID + "','',true,'','','',true,null,null,null,true,true);"
                                  + "\t\t} else{"
                                  + "\t\t\treturn false"
                                  + "\t\t}";
            // If the user confirms, the script fires the Anthem callback for cmdDelete; otherwise
            // it returns false, which stops the click. Removing the old value first leaves exactly
            // this handler.
            cmdDelete.Attributes.Remove("onclick");
            cmdDelete.Attributes.Add("onclick", updateConfirm);

            // Label text is reapplied on every SetupUI call from the local resource file.
            CategoryParent.Text = Localization.GetString("CategoryParent", LocalResourceFile);
            CategoryParentHelp.Text = Localization.GetString("CategoryParentHelp", LocalResourceFile);
            CategoryName.Text = Localization.GetString("CategoryName", LocalResourceFile);
            CategoryNameHelp.Text = Localization.GetString("CategoryNameHelp", LocalResourceFile);

            CategoryDirectUrl.Text = Localization.GetString("CategoryDirectUrl", LocalResourceFile);
            CategoryDirectUrlHelp.Text = Localization.GetString("CategoryDirectUrlHelp", LocalResourceFile);
            SecurityInherit.Text = Localization.GetString("SecurityInherit", LocalResourceFile);
            SecurityInheritHelp.Text = Localization.GetString("SecurityInheritHelp", LocalResourceFile);
            CategoryDirectView.Text = Localization.GetString("CategoryDirectView", LocalResourceFile);
            CategoryDirectViewHelp.Text = Localization.GetString("CategoryDirectViewHelp", LocalResourceFile);
            CategoryDirectKey.Text = Localization.GetString("CategoryDirectKey", LocalResourceFile);
            CategoryDirectKeyHelp.Text = Localization.GetString("CategoryDirectKeyHelp", LocalResourceFile);

            CategoryGeneralSettings.Text = Localization.GetString("CategoryGeneralSettings", LocalResourceFile);
            CategoryDirectViewSettings.Text = Localization.GetString("CategoryDirectViewSettings", LocalResourceFile);
            CategorySecuritySettings.Text = Localization.GetString("CategorySecuritySettings", LocalResourceFile);

            //--- Setup event triggers
            if (CategoryParentID == -1)
            {
                // A root category has no parent to inherit from, so inheritance, direct view and
                // the direct key are all disabled on the server side.
                chxSecurityInherit.Enabled = false;
                chxCategoryDirectView.Enabled = false;
                txtCategoryDirectKey.Enabled = false;
            }
            else
            {
                chxSecurityInherit.Enabled = true;
                // Client toggle: checking inherit disables every input inside pnlSecurity, and
                // unchecking enables them again.
                chxSecurityInherit.Attributes.Add("onclick", "var oSecurity=document.getElementById('" + pnlSecurity.ClientID + "');"
                                                          + "if(oSecurity != null){"
                                                          + "var oSecurityInputs = oSecurity.getElementsByTagName('INPUT');"
                                                          + "if (checked){"
                                                          + "for (var i=0; i<oSecurityInputs.length; i++) {oSecurityInputs[i].disabled=true;}"
                                                          + "}else{"
                                                          + "for (var i=0; i<oSecurityInputs.length; i++) {oSecurityInputs[i].disabled=false;}"
                                                          + "}"
                                                          + "}");
                // When inherit is already checked, the same disabling runs once after the
                // callback, because the re-rendered repeater would otherwise come back enabled.
                if (chxSecurityInherit.Checked)
                    Manager.AddScriptForClientSideEval("function setCatSecurity(){"
                                                        + "var oSecurity=document.getElementById('" + pnlSecurity.ClientID + "');"
                                                        + "if(oSecurity != null){"
                                                        + "var oSecurityInputs = oSecurity.getElementsByTagName('INPUT');"
                                                        + "for (var i=0; i<oSecurityInputs.length; i++) {oSecurityInputs[i].disabled=true;}"
                                                        + "}}"
                                                        + "setCatSecurity();");

                chxCategoryDirectView.Enabled = true;
                // Client toggle that enables the direct key box when direct view is checked, and
                // disables it while setting class aspNetDisabled when unchecked.
                chxCategoryDirectView.Attributes.Add("onclick", "var oCategoryDirectKey=document.getElementById('" + txtCategoryDirectKey.ClientID + "');"
                                                          + "if(oCategoryDirectKey){"
                                                          + "if (checked){"
                                                          + "oCategoryDirectKey.disabled = false;"
                                                          + "oCategoryDirectKey.setAttribute('class', '');"
                                                          + "} else {"
                                                          + "oCategoryDirectKey.disabled = true;"
                                                          + "oCategoryDirectKey.setAttribute('class', 'aspNetDisabled');"
                                                          + "}}");
                // The server-side state matches the client toggle, so the key box is only editable
                // when direct view is on.
                txtCategoryDirectKey.Enabled = chxCategoryDirectView.Checked;
            }

            // For a new category (CategoryID -1), rights are taken from the parent; adding under
            // category 12, for example, checks the user's rights on 12.
            Hashtable oUSC = Security.GetUserCategorySecurity((CategoryID != -1) ? CategoryID : CategoryParentID);
            // The security section shows only when rights were found and include changesecurity; a
            // null result hides it.
            pnSecuritySettings.Visible = oUSC != null && (bool)oUSC["changesecurity"];
        }

        /// <summary>
        /// Builds the rights string for tree nodes: a prefix (CATROOT for roots) and five 0/1 flags
        /// in the order view, add, edit, delete, changesecurity. For example, view plus add on a
        /// child gives "CAT|1|1|0|0|0", and missing rights give "CAT|0|0|0|0|0".
        /// </summary>
        private static string GetCategoriesecurityInfo(int iCategoryID, bool bRoot)
        {
            Hashtable oUSC = Security.GetUserCategorySecurity(iCategoryID);
            string sInfo = bRoot ? "CATROOT|" : "CAT|";

            if (oUSC != null)
            {
                sInfo += ((bool)oUSC["view"] ? "1" : "0") + "|"
                       + ((bool)oUSC["add"] ? "1" : "0") + "|"
                       + ((bool)oUSC["edit"] ? "1" : "0") + "|"
                       + ((bool)oUSC["delete"] ? "1" : "0") + "|"
                       + ((bool)oUSC["changesecurity"] ? "1" : "0");
            }
            else
            {
                sInfo += "0|0|0|0|0";
            }

            return sInfo;
        }

        /// <summary>
        /// Saves the form. Each check that fails queues a showErrorStatus script and returns early,
        /// so a failed check never writes anything. Insert and update follow separate paths, chosen
        /// by whether CategoryID is set.
        /// </summary>
        protected void cmdUpdate_Click(Object sender, EventArgs e)
        {
            // Runs first so the panel is re-rendered even when validation fails or an early return
            // is taken.
            SetupIsCallback();

            //Only if input valid
            if (Page.IsValid)
            {
                // Hides the pane before saving; error scripts are still queued afterwards.
                HideDetailPane();

                DocumentLibraryController cDocumentLibraryBLLC = new DocumentLibraryController();
                // Stays empty when the security section is hidden or inherit is checked, and an
                // empty value is what gets written in those cases.
                string sNewCategoryDORVATORRoleAssoc = "";
                // Whether the user may change security here, taken from the visibility that
                // SetupUI set.
                bool bSecurity = pnSecuritySettings.Visible;
                if (bSecurity && !chxSecurityInherit.Checked)
                {
                    string sDORVATORRoleName;
                    bool bView, bAdd, bEdit, bDelete, bChangeSecurity;
                    foreach (RepeaterItem oRepeaterItem in repSecurity.Items)
                    {
                        // Wraps the SQL-escaped role name in single quotes before it goes into the
                        // association string.
                        sDORVATORRoleName = "'" + Security.GetSqlSafeText(((HtmlInputHidden)oRepeaterItem.FindControl("hidDORVATORRoleName")).Value) + "'";
                        bView = ((CheckBox)oRepeaterItem.FindControl("chxView")).Checked;
                        bAdd = ((CheckBox)oRepeaterItem.FindControl("chxAdd")).Checked;
                        bEdit = ((CheckBox)oRepeaterItem.FindControl("chxEdit")).Checked;
                        bDelete = ((CheckBox)oRepeaterItem.FindControl("chxDelete")).Checked;
                        bChangeSecurity = ((CheckBox)oRepeaterItem.FindControl("chxChangeSecurity")).Checked;
                        // Rows with no right checked are left out, so only roles with at least one
                        // right are stored.
                        if (bView || bAdd || bEdit || bDelete || bChangeSecurity)
                        {
                            // Each role adds a quoted name and five flags ending in "|". For
                            // example, role A with view only and role B with view and edit give
                            // "'A',1,0,0,0,0|'B',1,0,1,0,0|".
                            sNewCategoryDORVATORRoleAssoc += sDORVATORRoleName + ","
                                                      + (bView ? "1," : "0,")
                                                      + (bAdd ? "1," : "0,")
                                                      + (bEdit ? "1," : "0,")
                                                      + (bDelete ? "1," : "0,")
                                                      + (bChangeSecurity ? "1" : "0") + "|";
                        }
                    }

                    // Strips the final "|" and any leading or trailing commas or pipes, giving
                    // "'A',1,0,0,0,0|'B',1,0,1,0,0" for the example above.
                    sNewCategoryDORVATORRoleAssoc = sNewCategoryDORVATORRoleAssoc.Trim(",|".ToCharArray());
                }
                // The selected parent id; int.Parse throws if the selected value is not numeric.
                int iCategoryParentID = int.Parse(cboCategoryParent.SelectedValue);

                // Insert path, taken when CategoryID holds the -1 default from an add bind.
                if (Null.IsNull(CategoryID)) //Insert
                {
                    //Check for category name unicity in parent category
                    DocumentLibraryInfoCategory cDocumentLibraryInfoCategory = cDocumentLibraryBLLC.SelectCategoryByCategoryName(iCategoryParentID, txtCategoryName.Text.Trim());
                    // Category names must be unique within one parent; any match blocks the
                    // insert.
                    if (cDocumentLibraryInfoCategory != null)
                    {
                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                          + Security.GetHtmlSafeText(Localization.GetString("errorExistingCategory", LocalResourceFile))
                                                          + "');");
                        return;
                    }
                    else
                    {
                        //Check for category direct key unicity
                        if (txtCategoryDirectKey.Text.Trim() != "")
                        {
                            // A new category has no id yet, so any existing category in the portal
                            // with the same direct key blocks the insert.
                            ArrayList aCategories = cDocumentLibraryBLLC.SelectCategoryByDirectKey(txtCategoryDirectKey.Text.Trim(), PortalId);
                            if (aCategories != null && aCategories.Count > 0)
                            {
                                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                   + Security.GetHtmlSafeText(Localization.GetString("errorExistingCategoryDirectKey", LocalResourceFile))
                                   + "');");
                                return;
                            }
                        }

                        //Add category
                        try
                        {
                            // Inheritance is stored as true when the user cannot change security
                            // or left inherit checked. The new id goes into CategoryID, which the
                            // later steps and the tree update use.
                            CategoryID = cDocumentLibraryBLLC.InsertCategory(iCategoryParentID
                                                                  , txtCategoryName.Text.Trim()
                                                                  , !bSecurity || chxSecurityInherit.Checked
                                                                  , chxCategoryDirectView.Checked
                                                                  , txtCategoryDirectKey.Text.Trim()
                                                                  , PortalId);
                            // The portal's category structure is rebuilt after an insert; the
                            // update path does not do this.
                            cDocumentLibraryBLLC.CategoryRebuild(PortalId);
                        }
                        catch (Exception exc)
                        {
                            Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                             + Security.GetHtmlSafeText(Localization.GetString("errorAddCategory", LocalResourceFile) + exc.Message)
                                                             + "');");
                            return;
                        }

                        //Add category security
                        try
                        {
                            // Writes the role rights for the new category. If that fails, the
                            // category just inserted is deleted again, so no category is left
                            // without the rights that were entered.
                            cDocumentLibraryBLLC.UpdateCategoryDORVATORRoleAssoc(CategoryID, sNewCategoryDORVATORRoleAssoc);
                        }
                        catch (Exception exc)
                        {
                            Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                             + Security.GetHtmlSafeText(Localization.GetString("errorAddCategory", LocalResourceFile) + exc.Message)
                                                             + "');");
                            cDocumentLibraryBLLC.DeleteCategory(CategoryID, PortalId);
                            return;
                        }

                        //--- Tree
                        bool bRoot = CategoryParentID == -1;
                        // The root flag comes from the bound CategoryParentID, not from the
                        // dropdown.
                        string sCategorysecurityInfo = GetCategoriesecurityInfo(CategoryID, bRoot);

                        if (CategoryParentID == -1)
                        {
                            // Adding a root category reloads the whole page instead of patching
                            // the tree, and passing true ends the response here. Child additions
                            // call updateTreeNodeAfterInsertCallback with the new id, parent,
                            // escaped name, rights string and direct-view flag.
                            Response.Redirect(Common.Globals.NavigateURL(), true);
                        }
                        else
                            Manager.AddScriptForClientSideEval("updateTreeNodeAfterInsertCallback('CAT|"
                                                              + CategoryID
                                                              + "','CAT|"
                                                              + cboCategoryParent.SelectedValue
                                                              + "','"
                                                              + GetJsSafeText(txtCategoryName.Text.Trim())
                                                              + "','"
                                                              + sCategorysecurityInfo
                                                              + "',"
                                                              + chxCategoryDirectView.Checked.ToString().ToLower()
                                                              + ");");
                    }
                }
                else //Update
                {
                    // True when the chosen parent is the category itself and it is not a root; for
                    // example, editing category 7 with 7 selected as parent is rejected.
                    bool bStaySameParentCategory = CategoryID == iCategoryParentID && CategoryParentID != -1 ? true : false;

                    //Check for category name unicity in parent category
                    if (bStaySameParentCategory)
                    {
                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                          + Security.GetHtmlSafeText(Localization.GetString("errorCategorySelfPointingChild", LocalResourceFile))
                                                          + "');");
                        return;
                    }
                    else if (iCategoryParentID == 0)
                    {
                        // Value 0 is what BindData assigns to categories where the user lacks the
                        // add right, so choosing one is refused.
                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                          + Security.GetHtmlSafeText(Localization.GetString("errorUnauthorizedParentCategory", LocalResourceFile))
                                                          + "');");
                        return;
                    }
                    else if (txtCategoryName.Text.Trim() == "")
                    {
                        // A name that is empty after trimming is rejected on the update path.
                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                          + Security.GetHtmlSafeText(Localization.GetString("errorRequiredCategory", LocalResourceFile))
                                                          + "');");
                        return;
                    }
                    else
                    {
                        // A match on this category's own id is allowed, so saving without
                        // renaming, or renaming to the same name, passes.
                        DocumentLibraryInfoCategory cDocumentLibraryInfoCategory = cDocumentLibraryBLLC.SelectCategoryByCategoryName(iCategoryParentID, txtCategoryName.Text.Trim());
                        if (cDocumentLibraryInfoCategory != null
                            && cDocumentLibraryInfoCategory.CategoryId != CategoryID)
                        {
                            Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                              + Security.GetHtmlSafeText(Localization.GetString("errorExistingCategory", LocalResourceFile))
                                                              + "');");
                            return;
                        }
                        else
                        {
                            //Check for category direct key unicity
                            if (txtCategoryDirectKey.Text.Trim() != "")
                            {
                                // Keys may repeat on this category itself; a match on any other id
                                // blocks the update.
                                ArrayList aCategories = cDocumentLibraryBLLC.SelectCategoryByDirectKey(txtCategoryDirectKey.Text.Trim(), PortalId);
                                foreach (DocumentLibraryInfoCategory cCategory in aCategories)
                                {
                                    if (cCategory.CategoryId != CategoryID)
                                    {
                                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                           + Security.GetHtmlSafeText(Localization.GetString("errorExistingCategoryDirectKey", LocalResourceFile))
                                           + "');");
                                        return;
                                    }
                                }
                            }

                            // Snapshot of the stored category, used to roll back if the security
                            // write fails and to keep the inheritance flag when the security
                            // section is hidden.
                            DocumentLibraryInfoCategory cCategoryBeforeEdit = cDocumentLibraryBLLC.SelectCategory(CategoryID);
                            //Check for ParentCategory is not one of the child of CategoryEdit
                            if (iCategoryParentID != CategoryParentID)
                            {
                                // Blocks cycles when the parent changes: moving category 5 under
                                // 9, where 9 is among all children of 5, is rejected.
                                ArrayList aviewAllChildren = cDocumentLibraryBLLC.SelectCategoryChildrenAll(CategoryID, PortalId);
                                foreach (DocumentLibraryInfoCategory DocumentLibraryInfoCategory in aviewAllChildren)
                                {
                                    if (DocumentLibraryInfoCategory.CategoryId == iCategoryParentID)
                                    {
                                        Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                                          + Security.GetHtmlSafeText(Localization.GetString("errorCategoryParentAlreadyChild", LocalResourceFile))
                                                                          + "');");
                                        return;
                                    }
                                }
                            }

                            //Edit category
                            try
                            {
                                // When the user cannot change security, the stored inheritance
                                // flag from the snapshot is kept instead of the hidden checkbox
                                // value.
                                cDocumentLibraryBLLC.UpdateCategory(CategoryID
                                                                  , iCategoryParentID
                                                                  , txtCategoryName.Text.Trim()
                                                                  , bSecurity ? chxSecurityInherit.Checked : cCategoryBeforeEdit.CategoryInheritSecurity
                                                                  , chxCategoryDirectView.Checked
                                                                  , txtCategoryDirectKey.Text.Trim()
                                                                  , PortalId);
                            }
                            catch (Exception exc)
                            {
                                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                                 + Security.GetHtmlSafeText(Localization.GetString("errorUpdateCategory", LocalResourceFile) + exc.Message)
                                                                 + "');");
                                return;
                            }

                            //Edit category security
                            try
                            {
                                // Role rights are only written when the security section was
                                // shown; an inherited category gets the empty string.
                                if (bSecurity)
                                    cDocumentLibraryBLLC.UpdateCategoryDORVATORRoleAssoc(CategoryID, sNewCategoryDORVATORRoleAssoc);
                            }
                            catch (Exception exc)
                            {
                                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                    + Security.GetHtmlSafeText(Localization.GetString("errorSecurityCategory", LocalResourceFile) + exc.Message)
                                                     + "');");
                                // Rolls the category back to the snapshot when the security write
                                // fails, then queues a second update error message.
                                cDocumentLibraryBLLC.UpdateCategory(cCategoryBeforeEdit.CategoryId
                                                  , cCategoryBeforeEdit.CategoryParentId
                                                  , cCategoryBeforeEdit.CategoryName
                                                  , cCategoryBeforeEdit.CategoryInheritSecurity
                                                  , cCategoryBeforeEdit.CategoryDirectViewOnly
                                                  , cCategoryBeforeEdit.CategoryDirectKey
                                                  , PortalId);
                                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                                 + Security.GetHtmlSafeText(Localization.GetString("errorUpdateCategory", LocalResourceFile) + exc.Message)
                                                                 + "');");
                                return;
                            }

                            //--- Tree
                            string sCategorysecurityInfo = GetCategoriesecurityInfo(CategoryID, false);
                            // Uses the CAT prefix even for roots, since the rights string here is
                            // always built with bRoot false. The tree node is moved and renamed
                            // using the dropdown value as its new parent key.
                            Manager.AddScriptForClientSideEval("updateTreeNodeAfterEditCallback('CAT|" + CategoryID
                                                              + "','CAT|" + cboCategoryParent.SelectedValue
                                                              + "','" + GetJsSafeText(txtCategoryName.Text.Trim())
                                                              + "','" + sCategorysecurityInfo
                                                              + "'," + chxCategoryDirectView.Checked.ToString().ToLower()
                                                              + ");");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Deletes the bound category from ViewState, then asks the tree to remove it. The parent
        /// key comes from the dropdown, which BindData disables for deletes so it keeps the bound
        /// parent.
        /// </summary>
        protected void cmdDelete_Click(Object sender, EventArgs e)
        {
            HideDetailPane();
            SetupIsCallback();

            DocumentLibraryController oDocumentLibraryBLLC = new DocumentLibraryController();
            //Delete Category
            try
            {
                // On failure, the error is shown and the tree is left as it was.
                oDocumentLibraryBLLC.DeleteCategory(CategoryID, PortalId);
            }
            catch (Exception exc)
            {
                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                 + Security.GetHtmlSafeText(Localization.GetString("errorDeleteCategory", LocalResourceFile) + exc.Message)
                                                 + "');");
                return;
            }
            //--- Tree
            Manager.AddScriptForClientSideEval("updateTreeNodeAfterDeleteCallback('CAT|" + CategoryID
                                              + "','CAT|" + cboCategoryParent.SelectedValue
                                              + "');");
        }

        /// <summary>
        /// Only hides the pane and refreshes the panel; nothing is saved.
        /// </summary>
        protected void cmdCancel_Click(Object sender, EventArgs e)
        {
            HideDetailPane();
            SetupIsCallback();
        }

        /// <summary>
        /// Callback entry that loads the form: "D" shows only Delete and locks the fields, "A"
        /// prepares a new category, and any other value edits. It stores both ids in ViewState,
        /// fills the parent picker and the role repeater, then calls SetupIsCallback.
        /// </summary>
        [Anthem.Method]
        public void BindData(int iCategoryID, int iCategoryParentID, string sActionType)
        {
            // Re-enabled first because an earlier delete bind may have disabled them, and the
            // control keeps state across callbacks.
            cboCategoryParent.Enabled = true;
            txtCategoryName.Enabled = true;

            //--- Tag title
            lblTitle.Text = Localization.GetString("CategorySettings", LocalResourceFile);

            //--- Button Update / Delete
            if (sActionType == "D")
            {
                // Delete mode swaps the Update button for Delete; every other mode does the
                // opposite.
                cmdUpdate.Visible = false;
                cmdDelete.Visible = true;
            }
            else
            {
                cmdUpdate.Visible = true;
                cmdDelete.Visible = false;
            }
            // Stored before the steps below, since the parent list, GetDORVATORPortalRoles and
            // SetupUI all read these properties.
            CategoryID = iCategoryID;
            CategoryParentID = iCategoryParentID;

            //--- List of parent categories
            DocumentLibraryController cDocumentLibraryBLLC = new DocumentLibraryController();
            // The root layout is used when editing or deleting a category whose parent is -1, or
            // when adding with both ids at -1 (a new root).
            if ((CategoryParentID == -1 && sActionType != "A") || (CategoryID == -1 && CategoryParentID == -1))
            {
                //--- Select category is root
                cboCategoryParent.ClearSelection();
                // Roots get a single blank item valued -1, selected and locked, so the update path
                // reads -1 as the parent.
                ListItem cListItem = new ListItem("", "-1");
                cListItem.Selected = true;
                cboCategoryParent.Items.Add(cListItem);
                cboCategoryParent.Enabled = false;
            }
            else
            {
                //--- Select category is a child of root
                ArrayList aCategoriesAndChildren;
                // Restricts the list to a subtree when CategoryIDRelativeRoot is set; otherwise
                // every portal category is listed.
                if (CategoryIDRelativeRoot != -1)
                {
                    aCategoriesAndChildren = cDocumentLibraryBLLC.SelectCategoryAndChildrenAll(true, CategoryIDRelativeRoot, PortalId)
                                             as ArrayList;
                }
                else
                {
                    aCategoriesAndChildren = cDocumentLibraryBLLC.SelectCategoryAll(true, PortalId)
                                             as ArrayList;
                }

                ArrayList aCategoryAllowedChild = new ArrayList();
                string sLevelIndentation;
                int iLevel;

                // Indents by level: a level-3 category named Docs becomes "... ... Docs", and
                // level 1 gets no prefix.
                foreach (DocumentLibraryInfoCategory cCategory in aCategoriesAndChildren)
                {
                    sLevelIndentation = "";
                    for (iLevel = 1; iLevel < cCategory.CategoryLevel; iLevel++)
                        sLevelIndentation += "... ";
                    // The indented and bracketed names are written onto the objects returned by
                    // the controller, and the picker binds to these changed objects.
                    cCategory.CategoryName = sLevelIndentation + cCategory.CategoryName;

                    Hashtable oUSC = Security.GetUserCategorySecurity(cCategory.CategoryId);
                    // Categories for which no rights are returned are left out of the picker.
                    if (oUSC != null)
                    {
                        if ((bool)oUSC["add"])
                            aCategoryAllowedChild.Add(cCategory);
                        else
                        {
                            // Without the add right, a category stays visible for structure but is
                            // shown in brackets, like "[... Docs]", and its id becomes 0 so saving
                            // rejects it. The current parent keeps its id so the existing
                            // selection still works.
                            if (cCategory.CategoryId != CategoryParentID)
                                cCategory.CategoryId = 0;
                            cCategory.CategoryName = '[' + cCategory.CategoryName + ']';
                            aCategoryAllowedChild.Add(cCategory);
                        }
                    }
                }

                cboCategoryParent.DataSource = aCategoryAllowedChild;
                cboCategoryParent.DataBind();
                try
                {
                    // The parent is selected only if it exists among the bound items; any error is
                    // logged and the default selection stays.
                    if (cboCategoryParent.Items.FindByValue(iCategoryParentID.ToString()) != null)
                        cboCategoryParent.SelectedValue = iCategoryParentID.ToString();
                }
                catch (Exception exc)
                {
                    DorvatorLog.Error(exc);
                }
                // In delete mode the parent cannot change, which also keeps the dropdown value
                // used by cmdDelete_Click equal to the bound parent.
                if (sActionType == "D")
                {
                    //--- cannot move a category to a new parent, just delete
                    cboCategoryParent.Enabled = false;
                }
            }

            //--- List of DORVATOR Roles
            repSecurity.DataSource = GetDORVATORPortalRoles();
            // Binds one row per role for the current CategoryID; repSecurity_ItemDataBound fires
            // for each row during this call.
            repSecurity.DataBind();

            // Edit and delete load the stored category into the form. For adds, inherit starts
            // unchecked for a new root (both ids -1) and checked for a new child.
            if (sActionType != "A")
            {
                //--- Get the category
                DocumentLibraryInfoCategory cCategory = cDocumentLibraryBLLC.SelectCategory(CategoryID);

                //--- Bind category fields
                txtCategoryName.Text = cCategory.CategoryName;
                txtCategoryDirectKey.Text = cCategory.CategoryDirectKey;
                chxCategoryDirectView.Checked = cCategory.CategoryDirectViewOnly;
                // Builds the direct link from the current URL: it removes m and Anthem_CallBack
                // parameters, sets cid, and appends the direct key as ck when one exists.
                string sCategoryDirectUrl = Page.Request.Url.AbsoluteUri;
                string sCategoryIDString = "cid=" + CategoryID;
                // Matches "?cid=" or "&cid=" together with its value up to the next ampersand,
                // case-insensitively.
                Regex regexCid = new Regex("\\?cid=[^&]*|&cid=[^&]*", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                Regex regexM = new Regex("\\?m=.*?[^&]|&m=.*?[^&]", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                Regex regexCallback = new Regex("\\?Anthem_CallBack=\\w*[^&]|&Anthem_CallBack=\\w*[^&]", RegexOptions.IgnoreCase | RegexOptions.Singleline);
                sCategoryDirectUrl = regexM.Replace(sCategoryDirectUrl, "");
                sCategoryDirectUrl = regexCallback.Replace(sCategoryDirectUrl, "");

                // An existing cid is replaced in place; for example, "...?cid=4&x=1" with
                // CategoryID 12 becomes "...?cid=12&x=1". Without cid, "&cid=12" is appended if a
                // query already exists, otherwise "?cid=12".
                if (sCategoryDirectUrl.IndexOf("?cid=") > 0)
                    sCategoryDirectUrl = regexCid.Replace(sCategoryDirectUrl, "?" + sCategoryIDString);
                else if (sCategoryDirectUrl.IndexOf("&cid=") > 0)
                    sCategoryDirectUrl = regexCid.Replace(sCategoryDirectUrl, "&" + sCategoryIDString);
                else if (sCategoryDirectUrl.IndexOf("?") < 0)
                    sCategoryDirectUrl += '?' + sCategoryIDString;
                else
                    sCategoryDirectUrl += '&' + sCategoryIDString;
                // For example, with key abc the link ends in "&cid=12&ck=abc".
                if (cCategory.CategoryDirectKey != String.Empty)
                    sCategoryDirectUrl += "&ck=" + cCategory.CategoryDirectKey;
                // Every forward slash in the link text becomes a backslash before it is shown.
                sCategoryDirectUrl = sCategoryDirectUrl.Replace('/', '\\');
                txtCategoryDirectUrl.Text = sCategoryDirectUrl;

                // Only child categories get the stored inheritance flag and editable direct-view
                // fields; roots keep them disabled.
                if (CategoryParentID != -1)
                {
                    //--- Only child categories can inherit security
                    chxSecurityInherit.Checked = cCategory.CategoryInheritSecurity;
                    chxCategoryDirectView.Enabled = true;
                    txtCategoryDirectKey.Enabled = true;
                }

                // In delete mode the name is read-only as well as the parent.
                if (sActionType == "D")
                {
                    //--- Category fields in read only mode
                    txtCategoryName.Enabled = false;
                }
            }
            else if (CategoryID == -1 && CategoryParentID == -1) //--- Add root
                chxSecurityInherit.Checked = false;
            else //--- Add child
                chxSecurityInherit.Checked = true;

            // Runs last because SetupUI reads CategoryParentID, CategoryID and the checkbox states
            // that were set above.
            SetupIsCallback();
            // Lets client script finish setting up the pane after the new markup arrives.
            Manager.AddScriptForClientSideEval("setUpDorvatorEditCategory();");
        }

        /// <summary>
        /// Builds the rows for the security repeater. Each portal role except the administrator
        /// role, compared case-insensitively, gets its stored rights for CategoryID, or all false.
        /// The unauthenticated-users role and the all-users role are then appended the same way, so
        /// those two always come last.
        /// </summary>
        private ArrayList GetDORVATORPortalRoles()
        {
            RoleController oRoleController = new RoleController();
            // Roles are listed in the order RoleController returns them.
            ArrayList aDORVATORRoleInfos = oRoleController.GetPortalRoles(PortalId);
            DocumentLibraryController oDocumentLibraryController = new DocumentLibraryController();
            // Stored associations for the current category; on an add bind, CategoryID is -1.
            ArrayList aDocumentLibraryInfoCategoryDORVATORRoles = oDocumentLibraryController.SelectCategoryDORVATORRoleAssocByCategoryId(CategoryID);
            ArrayList aReturn = new ArrayList();
            bool bFound;

            foreach (DotNetNuke.Security.Roles.RoleInfo oDORVATORRoleInfo in aDORVATORRoleInfos)
            {
                //--- Skip administrator DORVATOR role, administrators have all rights
                if (oDORVATORRoleInfo.RoleName.ToLower() != Security.UserAdministratorRoleName.ToLower())
                {
                    // Names are matched case-insensitively, and the first stored association found
                    // for a role wins.
                    bFound = false;
                    foreach (DocumentLibraryInfoCategoryDORVATORRole DocumentLibraryInfoCategoryDORVATORRole in aDocumentLibraryInfoCategoryDORVATORRoles)
                    {
                        if (DocumentLibraryInfoCategoryDORVATORRole.DORVATORRoleName.ToLower() == oDORVATORRoleInfo.RoleName.ToLower())
                        {
                            // The new row takes the portal role's spelling of the name, with the
                            // stored rights copied over.
                            DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                            oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = oDORVATORRoleInfo.RoleName;
                            oDocumentLibraryInfoCategoryNewDORVATORRole.View = DocumentLibraryInfoCategoryDORVATORRole.View;
                            oDocumentLibraryInfoCategoryNewDORVATORRole.Add = DocumentLibraryInfoCategoryDORVATORRole.Add;
                            oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = DocumentLibraryInfoCategoryDORVATORRole.Edit;
                            oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = DocumentLibraryInfoCategoryDORVATORRole.Delete;
                            oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = DocumentLibraryInfoCategoryDORVATORRole.ChangeSecurity;
                            aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
                            bFound = true;
                            break;
                        }
                    }
                    // A role with no stored association gets a row with every right false, so it
                    // can still be granted rights.
                    if (!bFound)
                    {
                        DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                        oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = oDORVATORRoleInfo.RoleName;
                        oDocumentLibraryInfoCategoryNewDORVATORRole.View = false;
                        oDocumentLibraryInfoCategoryNewDORVATORRole.Add = false;
                        oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = false;
                        oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = false;
                        oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = false;
                        aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
                    }
                }
            }

            // The unauthenticated-users role is not among the portal roles, so its row is added on
            // its own, with stored rights or all false.
            bFound = false;
            foreach (DocumentLibraryInfoCategoryDORVATORRole DocumentLibraryInfoCategoryDORVATORRole in aDocumentLibraryInfoCategoryDORVATORRoles)
            {
                if (DocumentLibraryInfoCategoryDORVATORRole.DORVATORRoleName.ToLower() == DotNetNuke.Common.Globals.glbRoleUnauthUserName.ToLower())
                {
                    DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                    oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = DotNetNuke.Common.Globals.glbRoleUnauthUserName;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.View = DocumentLibraryInfoCategoryDORVATORRole.View;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Add = DocumentLibraryInfoCategoryDORVATORRole.Add;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = DocumentLibraryInfoCategoryDORVATORRole.Edit;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = DocumentLibraryInfoCategoryDORVATORRole.Delete;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = DocumentLibraryInfoCategoryDORVATORRole.ChangeSecurity;
                    aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
                    bFound = true;
                    break;
                }
             }
            if (!bFound)
            {
                DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = DotNetNuke.Common.Globals.glbRoleUnauthUserName;
                oDocumentLibraryInfoCategoryNewDORVATORRole.View = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Add = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = false;
                aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
            }

            // The all-users role is handled the same way and added as the final row.
            bFound = false;
            foreach (DocumentLibraryInfoCategoryDORVATORRole DocumentLibraryInfoCategoryDORVATORRole in aDocumentLibraryInfoCategoryDORVATORRoles)
            {
                if (DocumentLibraryInfoCategoryDORVATORRole.DORVATORRoleName.ToLower() == DotNetNuke.Common.Globals.glbRoleAllUsersName.ToLower())
                {
                    DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                    oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = DotNetNuke.Common.Globals.glbRoleAllUsersName;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.View = DocumentLibraryInfoCategoryDORVATORRole.View;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Add = DocumentLibraryInfoCategoryDORVATORRole.Add;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = DocumentLibraryInfoCategoryDORVATORRole.Edit;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = DocumentLibraryInfoCategoryDORVATORRole.Delete;
                    oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = DocumentLibraryInfoCategoryDORVATORRole.ChangeSecurity;
                    aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
                    bFound = true;
                    break;
                }
             }
            if (!bFound)
            {
                DocumentLibraryInfoCategoryDORVATORRole oDocumentLibraryInfoCategoryNewDORVATORRole = new DocumentLibraryInfoCategoryDORVATORRole();
                oDocumentLibraryInfoCategoryNewDORVATORRole.DORVATORRoleName = DotNetNuke.Common.Globals.glbRoleAllUsersName;
                oDocumentLibraryInfoCategoryNewDORVATORRole.View = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Add = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Edit = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.Delete = false;
                oDocumentLibraryInfoCategoryNewDORVATORRole.ChangeSecurity = false;
                aReturn.Add(oDocumentLibraryInfoCategoryNewDORVATORRole);
            }

            // Result order: portal roles in returned order, then unauthenticated users, then all
            // users.
            return aReturn;
        }

        /// <summary>
        /// Callback that moves or renames a category without the form. It does nothing when the
        /// target equals the CategoryParentID from the last bind, or when the user lacks add on the
        /// target or edit on the moved category. The stored inheritance, direct-view and key values
        /// are kept.
        /// </summary>
        [Anthem.Method]
        public void UpdateCategory(int iCategoryId, int iTargetCategoryId, string sCategoryName, int iCategoryOrder)
        {
            if (iTargetCategoryId == CategoryParentID)
                return;

            //--- Check the category parent has add rights
            Hashtable oUSC = Security.GetUserCategorySecurity(iTargetCategoryId);
            // Requires the add right on the destination; missing rights end the call silently,
            // with no message.
            if (oUSC == null || !((bool)oUSC["add"]))
                return;

            //--- Check the moved category has edit rights
            Hashtable oSourceUSC = Security.GetUserCategorySecurity(iCategoryId);
            // Requires the edit right on the category being moved, again with no message when it
            // is missing.
            if (oSourceUSC == null || !((bool)oSourceUSC["edit"]))
                return;

            //--- Update category
            DocumentLibraryController oDocumentLibraryBLLC = new DocumentLibraryController();
            // Read before the update so inheritance, direct view and the direct key are written
            // back unchanged; only the parent and the name come from the arguments.
            DocumentLibraryInfoCategory oCategoryBeforeEdit = oDocumentLibraryBLLC.SelectCategory(iCategoryId);
            try
            {
                oDocumentLibraryBLLC.UpdateCategory(iCategoryId
                                                   , iTargetCategoryId
                                                   , sCategoryName
                                                   , oCategoryBeforeEdit.CategoryInheritSecurity
                                                   , oCategoryBeforeEdit.CategoryDirectViewOnly
                                                   , oCategoryBeforeEdit.CategoryDirectKey
                                                   , PortalId);
            }
            catch (Exception exc)
            {
                Manager.AddScriptForClientSideEval("showErrorStatus('"
                                                 + Security.GetHtmlSafeText(Localization.GetString("errorUpdateCategory", LocalResourceFile) + exc.Message)
                                                 + "');");
                return;
            }
            //--- Tree
            string sCategorysecurityInfo = "CAT|"
                                          + ((bool)oUSC["view"] ? "1" : "0") + "|"
                                          + ((bool)oUSC["add"] ? "1" : "0") + "|"
                                          + ((bool)oUSC["edit"] ? "1" : "0") + "|"
                                          + ((bool)oUSC["delete"] ? "1" : "0") + "|"
                                          + ((bool)oUSC["changesecurity"] ? "1" : "0") + "|";
            // The rights string is built from the target category's rights and ends with "|", for
            // example "CAT|1|1|1|0|0|". Null is passed for the direct-view flag.
            Manager.AddScriptForClientSideEval("updateTreeNodeAfterEditCallback('CAT|" + iCategoryId
                                              + "','CAT|" + iTargetCategoryId
                                              + "','" + GetJsSafeText(sCategoryName)
                                              + "','" + sCategorysecurityInfo
                                              + "',null);");
        }

        /// <summary>
        /// Index -1 is passed to displayDetailPanes, a client function defined outside this
        /// control.
        /// </summary>
        private static void HideDetailPane()
        {
            Manager.AddScriptForClientSideEval("displayDetailPanes(-1);");
        }

        /// <summary>
        /// Escapes text for use inside a single-quoted JavaScript string in generated script. For
        /// example, "O'Neil &lt;b&gt;" becomes "O\'Neil \x3cb\x3e". Null returns an empty string.
        /// </summary>
        private static string GetJsSafeText(string sText)
        {
            if (sText == null)
                return "";
            StringBuilder sb = new StringBuilder();
            foreach (char c in sText)
            {
                switch (c)
                {
                    case '\\': sb.Append("\\\\"); break;
                    case '\'': sb.Append("\\'"); break;
                    case '"': sb.Append("\\\""); break;
                    case '<': sb.Append("\\x3c"); break;
                    case '>': sb.Append("\\x3e"); break;
                    case '&': sb.Append("\\x26"); break;
                    default:
                        if (c < ' ' || c == '\u2028' || c == '\u2029')
                            sb.Append("\\u" + ((int)c).ToString("x4"));
                        else
                            sb.Append(c);
                        break;
                }
            }
            return sb.ToString();
        }

        /// <summary>
        /// Localizes the header labels that exist in the template, then, for each data row, wires
        /// every rights checkbox to a client function. The ids of the related checkboxes in the
        /// same row are passed so the client can keep the rights consistent.
        /// </summary>
        protected void repSecurity_ItemDataBound(object source, RepeaterItemEventArgs e)
        {
            if (e.Item.ItemType == ListItemType.Header)
            {
                //--- Security header items
                if (e.Item.FindControl("lblRole") != null)
                {
                    Label lblRole = (Label)e.Item.FindControl("lblRole");
                    lblRole.Text = Localization.GetString("lblRole.Text", LocalResourceFile);
                }
                if (e.Item.FindControl("lblView") != null)
                {
                    Label lblView = (Label)e.Item.FindControl("lblView");
                    lblView.Text = Localization.GetString("lblView.Text", LocalResourceFile);
                }
                if (e.Item.FindControl("lblAdd") != null)
                {
                    Label lblAdd = (Label)e.Item.FindControl("lblAdd");
                    lblAdd.Text = Localization.GetString("lblAdd.Text", LocalResourceFile);
                }
                if (e.Item.FindControl("lblEdit") != null)
                {
                    Label lblEdit = (Label)e.Item.FindControl("lblEdit");
                    lblEdit.Text = Localization.GetString("lblEdit.Text", LocalResourceFile);
                }
                if (e.Item.FindControl("lblDelete") != null)
                {
                    Label lblDelete = (Label)e.Item.FindControl("lblDelete");
                    lblDelete.Text = Localization.GetString("lblDelete.Text", LocalResourceFile);
                }
                if (e.Item.FindControl("lblChangeSecurity") != null)
                {
                    Label lblChangeSecurity = (Label)e.Item.FindControl("lblChangeSecurity");
                    lblChangeSecurity.Text = Localization.GetString("lblChangeSecurity.Text", LocalResourceFile);
                }
            }
            if (e.Item.ItemType == ListItemType.Item || e.Item.ItemType == ListItemType.AlternatingItem)
            {
                try
                {
                    CheckBox chxView = (CheckBox)e.Item.FindControl("chxView");
                    CheckBox chxAdd = (CheckBox)e.Item.FindControl("chxAdd");
                    CheckBox chxEdit = (CheckBox)e.Item.FindControl("chxEdit");
                    CheckBox chxDelete = (CheckBox)e.Item.FindControl("chxDelete");
                    CheckBox chxChangeSecurity = (CheckBox)e.Item.FindControl("chxChangeSecurity");
                    // viewCheck receives the add, edit and delete ids, a null in the fourth slot,
                    // then the change-security id, in that order.
                    chxView.Attributes.Add("onClick", "viewCheck(this,'"
                                                       + chxAdd.ClientID + "','"
                                                       + chxEdit.ClientID + "','"
                                                       + chxDelete.ClientID + "'"
                                                       + ",null"
                                                       + ",'" + chxChangeSecurity.ClientID + "'"
                                                       + ");");
                    // The add, edit and delete handlers pass the view box id; edit also passes the
                    // change-security id.
                    chxAdd.Attributes.Add("onClick", "addCheck(this,'"
                                                      + chxView.ClientID + "'"
                                                     + ");");
                    chxEdit.Attributes.Add("onClick", "editCheck(this,'"
                                                       + chxView.ClientID + "'"
                                                       + ",'" + chxChangeSecurity.ClientID + "'"
                                                       + ");");
                    chxDelete.Attributes.Add("onClick", "deleteCheck(this,'"
                                                          + chxView.ClientID + "'"
                                                         + ");");
                    // changeSecurityCheck receives the view and edit box ids. If any checkbox is
                    // missing, the empty catch leaves that row without handlers instead of failing
                    // the bind.
                    chxChangeSecurity.Attributes.Add("onClick", "changeSecurityCheck(this,'"
                                                                 + chxView.ClientID + "','"
                                                                 + chxEdit.ClientID + "'"
                                                               + ");");
                }
                catch
                { }
            }
        }
    }
}
