/*
 * Edits the settings of a search results module: LoadSettings fills the form from the tab-module
 * settings on the first request, and UpdateSettings writes the form back under the same keys. The
 * search scope list has up to three sources: spider URLs from SearchSpiderSettingsController,
 * portal folders built from the settings of the crawler's scheduled task, and an optional
 * DocumentLibrary entry. Items are preselected from the stored comma-separated "searchscope"
 * value, or by per-source defaults when none is stored. UpdateSettings saves only if the page
 * validates, and valSearchScope_ServerValidate fails when the scope list has items but none is
 * selected.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using DotNetNuke.Services.Scheduling;
using DotNetNuke.Professional.SearchCrawler.SearchSpider;

namespace DotNetNuke.Professional.SearchCrawler.SearchResults
{
    /// <summary>
    /// Module settings control whose fields are the form's labels and inputs; the two overrides
    /// load and save them.
    /// </summary>
    public class SearchResultsSettings : ModuleSettingsBase
    {
        protected UserControl plShowOnSearch;
        protected CheckBox chkShowOnSearch;
        protected UserControl plSearchByRole;
        protected CheckBox chxSearchByRole;
        protected UserControl plSearchScope;
        protected ListBox lsbSearchScope;
        protected CustomValidator valSearchScope;
        protected UserControl plResultsPerPage;
        protected TextBox txtResultsPerPage;
        protected UserControl plTitleLength;
        protected TextBox txtTitleLength;
        protected UserControl plTitleLinkTarget;
        protected DropDownList ddlTitleLinkTarget;
        protected UserControl plDescriptionFragments;
        protected TextBox txtDescriptionFragments;
        protected UserControl plDescriptionHide;
        protected CheckBox chkDescriptionHide;

        public override void LoadSettings()
        {
            try
            {
                // Runs only on the first request, because each step uses Items.Add: a postback
                // would add every list item again and overwrite the user's edits held in view
                // state.
                if (!Page.IsPostBack)
                {
                    ddlTitleLinkTarget.Items.Add(new ListItem(Localization.GetString("targetSelf.Text", LocalResourceFile),
                                                              "_self"));
                    ddlTitleLinkTarget.Items.Add(new ListItem(Localization.GetString("targetBlank.Text", LocalResourceFile),
                                                              "_blank"));

                    // arSettings stays null when no scope has been stored, and each source below
                    // then falls back to its own default selection.
                    string[] arSettings = null;
                    var bIsAlreadySelected = false;
                    if ((string) TabModuleSettings["searchscope"] != null)
                    {
                        arSettings = ((string) TabModuleSettings["searchscope"]).Split(',');
                    }

                    var objCtrl = new SearchSpiderSettingsController();
                    var objSpiderItems = objCtrl.SelectUrl();

                    // Each spider URL becomes a list item whose text and value are both the URL.
                    foreach (SearchSpiderSettingsInfoUrl objInfo in objSpiderItems)
                    {
                        var strUrl = objInfo.Url;
                        var objItem = new ListItem(strUrl);
                        lsbSearchScope.Items.Add(objItem);
                        // With a stored scope, the URL is selected if any stored entry equals it
                        // ignoring case. Without one, only the URL equal to the default portal
                        // alias after AddHTTP is selected.
                        if (arSettings != null)
                        {
                            foreach (string t in arSettings)
                            {
                                if (strUrl.ToLower() == t.ToLower())
                                {
                                    objItem.Selected = true;
                                    break;
                                }
                            }
                        }
                        else if (strUrl.Equals(Common.Globals.AddHTTP(PortalSettings.DefaultPortalAlias), StringComparison.InvariantCultureIgnoreCase))
                        {
                            objItem.Selected = true;
                        }
                    }

                    // Looks up the crawler's scheduled task by its type name. If this returns
                    // null, the full schedule list is scanned for an item with the same
                    // TypeFullName.
                    var objScheduler = SchedulingProvider.Instance().GetSchedule("DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler", "");
                    if (objScheduler == null)
                    {
                        var objSchedulers = SchedulingProvider.Instance().GetSchedule();
                        foreach (ScheduleItem objSch in objSchedulers)
                        {
                            if (objSch.TypeFullName == "DotNetNuke.Professional.SearchCrawler.SearchSpider.SearchSpider, DotNetNuke.Professional.SearchCrawler")
                            {
                                objScheduler = objSch;
                                break;
                            }
                        }
                    }

                    // The folder and document library entries come from this schedule's settings,
                    // so loading cannot continue without it. The catch below reports the
                    // exception, and the spider URLs already added stay in the list.
                    if (objScheduler == null)
                    {
                        throw new Exception("SearchCrawler - No Scheduled Item Settings found.  If you enabled \"Run on Servers\" scheduler attribute, make sure that the server name is the same as the one reported in the \"Host Name\" of the Host Settings section");
                    }

                    // IndexBaseDirectories is an escaped list of physical folders, split by
                    // EscapedString.Seperate. IndexBaseDirectoriesRootUrl is the URL prefix put in
                    // front of each folder's relative part.
                    var strBaseDir = objScheduler.GetSetting("IndexBaseDirectories");
                    var strRootUrl = objScheduler.GetSetting("IndexBaseDirectoriesRootUrl");

                    if (!String.IsNullOrEmpty(strBaseDir))
                    {
                        var folders = EscapedString.Seperate(strBaseDir);
                        foreach (var folder in folders)
                        {
                            //d:\Shared\Website\Portals\2 -> Portals\2
                            var portalsIndex = folder.ToLower().IndexOf("portals");
                            // The search for "portals" ignores case because the folder is lowered
                            // first, and folders without it are skipped entirely.
                            if (portalsIndex < 0)
                            {
                                continue;
                            }
                            var folderItem = folder.Substring(portalsIndex, folder.Length - portalsIndex);
                            var folderUrl = strRootUrl + "/" + folderItem.Replace("\\", "/");
                            var objItem = new ListItem(folderUrl);
                            lsbSearchScope.Items.Add(objItem);
                            if (arSettings != null)
                            {
                                foreach (string t in arSettings)
                                {
                                    if (folderUrl.ToLower() == t.ToLower())
                                    {
                                        objItem.Selected = true;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                // With no stored scope, every folder item starts selected.
                                objItem.Selected = true;
                            }
                        }
                    }

                    bool bIsDocumentLibExportEnabled;
                    // TryParse reports whether the setting parsed, and the out variable holds its
                    // value. The DocumentLibrary item is added only when IndexEnableDL parses as
                    // true, so a missing or unparsable setting adds nothing.
                    var blnIsDocumentLibExportEnabled = bool.TryParse(objScheduler.GetSetting("IndexEnableDL"), out bIsDocumentLibExportEnabled);
                    if (blnIsDocumentLibExportEnabled)
                    {
                        if (bIsDocumentLibExportEnabled)
                        {
                            var objItem = new ListItem("DocumentLibrary");
                            lsbSearchScope.Items.Add(objItem);
                            if (arSettings != null)
                            {
                                foreach (string t in arSettings)
                                {
                                    if ("documentlibrary" == t.ToLower())
                                    {
                                        objItem.Selected = true;
                                        break;
                                    }
                                }
                            }
                            else
                            {
                                objItem.Selected = true;
                            }
                        }
                    }

                    // Checks whether any source selected an item, for example when a stored scope
                    // matches nothing in the current list.
                    foreach (ListItem li in lsbSearchScope.Items)
                    {
                        if (li.Selected)
                        {
                            bIsAlreadySelected = true;
                            break;
                        }
                    }

                    // If nothing is selected, the whole list is selected instead, mirroring the
                    // fallback in UpdateSettings.
                    if (!bIsAlreadySelected)
                    {
                        foreach (ListItem li in lsbSearchScope.Items)
                        {
                            li.Selected = true;
                        }
                    }

                    // Search role
                    chxSearchByRole.Checked = false;
                    // Flags are stored as "Y" or "N"; any value other than "Y" leaves the box
                    // unchecked.
                    if ((TabModuleSettings["searchbyrole"] != null) && ((string) TabModuleSettings["searchbyrole"] != ""))
                    {
                        if ((string) TabModuleSettings["searchbyrole"] == "Y")
                        {
                            chxSearchByRole.Checked = true;
                        }
                    }

                    // Results number per page
                    if ((TabModuleSettings["resultsperpage"] != null) && ((string) TabModuleSettings["resultsperpage"] != ""))
                    {
                        // Stored numbers are copied as text without a numeric check. The defaults
                        // are 10 results per page, a title length of 100 and 3 description
                        // fragments.
                        txtResultsPerPage.Text = (string) TabModuleSettings["resultsperpage"];
                    }
                    else
                    {
                        txtResultsPerPage.Text = "10";
                    }

                    //Title length
                    if ((TabModuleSettings["titlelength"] != null) && ((string) TabModuleSettings["titlelength"] != ""))
                    {
                        txtTitleLength.Text = (string) TabModuleSettings["titlelength"];
                    }
                    else
                    {
                        txtTitleLength.Text = "100";
                    }

                    //DescriptionFragmentsNumber
                    if ((TabModuleSettings["fragmentsnumber"] != null) && ((string) TabModuleSettings["fragmentsnumber"] != ""))
                    {
                        txtDescriptionFragments.Text = (string) TabModuleSettings["fragmentsnumber"];
                    }
                    else
                    {
                        txtDescriptionFragments.Text = "3";
                    }


                    chkDescriptionHide.Checked = false;
                    if ((TabModuleSettings["hidefragments"] != null) && ((string) TabModuleSettings["hidefragments"] != ""))
                    {
                        if ((string) TabModuleSettings["hidefragments"] == "Y")
                        {
                            chkDescriptionHide.Checked = true;
                        }
                    }

                    // Unlike the other flags, this one defaults to checked, and only a stored "N"
                    // clears it.
                    chkShowOnSearch.Checked = true;
                    if ((TabModuleSettings["showonsearch"] != null) && ((string) TabModuleSettings["showonsearch"] != ""))
                    {
                        if ((string) TabModuleSettings["showonsearch"] == "N")
                        {
                            chkShowOnSearch.Checked = false;
                        }
                    }

                    //Target
                    if ((TabModuleSettings["target"] != null) && ((string) TabModuleSettings["target"] != ""))
                    {
                        // The stored value is matched against the item values "_self" and
                        // "_blank". When no value is stored, the drop-down shows its first item,
                        // "_self".
                        ddlTitleLinkTarget.Items.FindByValue((string) TabModuleSettings["target"]).Selected = true;
                    }
                }
            }
            catch (Exception exc)
            {
                // Any failure while loading, including the missing-schedule exception, is passed
                // to the module load exception handler.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        public override void UpdateSettings()
        {
            try
            {
                // Validation runs before anything is saved. If the page is invalid, none of the
                // settings are written.
                Page.Validate();
                if (Page.IsValid)
                {
                    var objModules = new ModuleController();
                    var strSearchScope = "";
                    foreach (ListItem li in lsbSearchScope.Items)
                    {
                        if (li.Selected)
                        {
                            strSearchScope = strSearchScope + li.Value + ",";
                        }
                    }
                    // If nothing was selected, every item is stored. An empty list stores "",
                    // which LoadSettings splits into one empty entry; it matches no URL there, so
                    // the select-all fallback applies.
                    if (strSearchScope.Trim() == string.Empty)
                    {
                        foreach (ListItem li in lsbSearchScope.Items)
                        {
                            strSearchScope = strSearchScope + li.Value + ",";
                        }
                    }

                    objModules.UpdateTabModuleSetting(TabModuleId, "searchscope", strSearchScope);
                    // Flags are written as "Y" or "N", the values LoadSettings checks for.
                    objModules.UpdateTabModuleSetting(TabModuleId, "searchbyrole", (chxSearchByRole.Checked) ? "Y" : "N");
                    // Numeric fields are saved as the raw text typed by the user.
                    objModules.UpdateTabModuleSetting(TabModuleId, "resultsperpage", txtResultsPerPage.Text);
                    objModules.UpdateTabModuleSetting(TabModuleId, "titlelength", txtTitleLength.Text);
                    objModules.UpdateTabModuleSetting(TabModuleId, "fragmentsnumber", txtDescriptionFragments.Text);
                    objModules.UpdateTabModuleSetting(TabModuleId, "hidefragments", (chkDescriptionHide.Checked) ? "Y" : "N");
                    objModules.UpdateTabModuleSetting(TabModuleId, "showonsearch", (chkShowOnSearch.Checked) ? "Y" : "N");
                    // Saves "_self" or "_blank", which LoadSettings looks up again with
                    // FindByValue.
                    objModules.UpdateTabModuleSetting(TabModuleId, "target", ddlTitleLinkTarget.SelectedValue);
                }
            }
            catch (Exception exc)
            {
                // Save failures go through the same module load exception handler as LoadSettings.
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void valSearchScope_ServerValidate(object source, ServerValidateEventArgs args)
        {
            args.IsValid = true;
            // Fails only when the list has items but SelectedIndex is -1, so an empty scope list
            // passes validation.
            if (lsbSearchScope.Items.Count > 0 && (lsbSearchScope.SelectedIndex == -1))
            {
                args.IsValid = false;
            }
        }
    }
}
