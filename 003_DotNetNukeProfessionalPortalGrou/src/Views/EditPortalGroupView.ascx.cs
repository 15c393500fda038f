/*
 * Shows and edits one portal group. It holds no data logic of its own: it raises events and reads
 * back the EditPortalGroupViewModel that the event subscribers fill. Every load raises
 * GetPortalGroup and then GetAvailablePortals, so Model is current before any button handler runs.
 * Only the first request copies Model into the controls. Save, delete, add and remove turn the
 * form or the selected list items into event args and raise the matching event. After an add or
 * remove, the dual list box is rebound from Model. The add and remove loops report per-portal
 * progress and lengthen the script timeout while they run.
 */
using System;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Framework;
using DotNetNuke.Professional.PortalGroups.Components;
using DotNetNuke.Professional.PortalGroups.ViewModels;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.WebControls;
using DotNetNuke.Web.Mvp;
using DotNetNuke.Web.UI.WebControls;
using Telerik.Web.UI;
using Telerik.Web.UI.Upload;

namespace DotNetNuke.Professional.PortalGroups.Views
{
    public class EditPortalGroupView : ModuleView<EditPortalGroupViewModel>, IEditPortalGroupView
    {
        /// <summary>
        /// In seconds. Used both as the async postback timeout and as the temporary
        /// Server.ScriptTimeout during add and remove batches.
        /// </summary>
        private const int Timeout = 3600;

        protected HtmlGenericControl addPortalGroupMessage;
        protected UserControl nameLabel;
        protected TextBox nameTextBox;
        protected UserControl descriptionLabel;
        protected TextBox descriptionTextBox;
        protected UserControl masterPortalLabel;
        protected Label masterPortal;
        protected DropDownList availablePortalsList;
        protected HtmlGenericControl domainRow;
        protected UserControl domainLabel;
        protected TextBox domainTextBox;
        protected HtmlGenericControl noPortals;
        protected HtmlGenericControl memberPortalsRow;
        protected UserControl memberPortalsLabel;
        protected DualListBox portalsDualListBox;
        protected UserControl copyUsersLabel;
        protected CheckBox copyUsers;
        protected DorvatorProgressManager progressManager;
        protected DorvatorProgressArea managePortalProgressArea;
        protected LinkButton createButton;
        protected LinkButton updateButton;
        protected LinkButton deleteButton;
        protected HyperLink cancelHyperLink;

        #region IEditPortalGroupViews Members

        public event EventHandler<PortalEventArgs> AddPortal;
        public event EventHandler<PortalGroupEventArgs> DeletePortalGroup;
        public event EventHandler GetPortalGroup;
        public event EventHandler GetAvailablePortals;
        public event EventHandler<PortalEventArgs> RemovePortal;
        public event EventHandler<PortalGroupEventArgs> SavePortalGroup;

        #endregion

        /// <summary>
        /// The sender argument is ignored. With no subscriber attached, nothing is saved.
        /// </summary>
        protected void OnSave(object sender)
        {
            if (SavePortalGroup != null)
            {
                SavePortalGroup(this, new PortalGroupEventArgs {PortalGroup = BindPortalGroup()});
            }
        }

        /// <summary>
        /// Builds a new PortalGroupInfo from the current text boxes, taking the id from Model. Both
        /// save and delete use it.
        /// </summary>
        private PortalGroupInfo BindPortalGroup()
        {
            // An id of -1 takes the master from the drop-down, e.g. selection "5" gives
            // MasterPortalId 5. Any other id, e.g. 7, keeps Model's MasterPortalId whatever the
            // list shows. int.Parse throws if the selected value is not an integer.
            return new PortalGroupInfo
                       {
                           PortalGroupId = Model.PortalGroup.PortalGroupId,
                           PortalGroupName = nameTextBox.Text,
                           PortalGroupDescription = descriptionTextBox.Text,
                           AuthenticationDomain = domainTextBox.Text,
                           MasterPortalId = Model.PortalGroup.PortalGroupId == -1 ? int.Parse(availablePortalsList.SelectedValue) : Model.PortalGroup.MasterPortalId
                       };
        }

        /// <summary>
        /// Tailors the upload-style Telerik progress area to report portals and users instead of
        /// files and bytes.
        /// </summary>
        private void ConfigureProgressBar()
        {
            // Set the page to undo the telerik fix so that it reports correctly
            if (!IsPostBack)
            {
                // "& ~flag" clears just that one indicator bit and keeps the others. This one is
                // cleared only on the first request.
                managePortalProgressArea.ProgressIndicators = managePortalProgressArea.ProgressIndicators & ~ProgressIndicators.SelectedFilesCount;
            }

            // Remove unused features
            managePortalProgressArea.ProgressIndicators = managePortalProgressArea.ProgressIndicators & ~ProgressIndicators.TimeEstimated;
            // These two are cleared on every load, postbacks included.
            managePortalProgressArea.ProgressIndicators = managePortalProgressArea.ProgressIndicators & ~ProgressIndicators.TransferSpeed;

            // Set the text in the progress bar
            managePortalProgressArea.Localization.Total = Localization.GetString("TotalPortals", LocalResourceFile);
            // Relabels the upload captions with portal/user wording from the module's local
            // resource file.
            managePortalProgressArea.Localization.TotalFiles = Localization.GetString("TotalUsers", LocalResourceFile);
            managePortalProgressArea.Localization.Uploaded = Localization.GetString("TotalProgress", LocalResourceFile);
            managePortalProgressArea.Localization.UploadedFiles = Localization.GetString("Progress", LocalResourceFile);
            managePortalProgressArea.Localization.CurrentFileName = Localization.GetString("Processing", LocalResourceFile);

        }

        /// <summary>
        /// Add mode shows the master drop-down, the create button and the add message. Edit mode
        /// shows the master name, the update button, and the member and domain rows. Delete
        /// visibility follows ShowDelete alone.
        /// </summary>
        private void SetVisibility()
        {
            masterPortal.Visible = !Model.IsAddMode;
            availablePortalsList.Visible = Model.IsAddMode;
            createButton.Visible = Model.IsAddMode;
            updateButton.Visible = !Model.IsAddMode;
            memberPortalsRow.Visible = !Model.IsAddMode;
            domainRow.Visible = !Model.IsAddMode;
            addPortalGroupMessage.Visible = Model.IsAddMode;
            deleteButton.Visible = Model.ShowDelete;
            cancelHyperLink.NavigateUrl = Model.ListViewUrl;
            // The "no portals" notice appears exactly when there are zero candidate member
            // portals.
            noPortals.Visible = Model.AvailableMemberPortals.Count == 0;
        }

        #region Event handlers

        /// <summary>
        /// Handlers are attached in Init so they are in place before ASP.NET raises the postback
        /// click events, which run after Load.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            createButton.Click += createButton_Click;
            deleteButton.Click += deleteButton_Click;
            updateButton.Click += updateButton_Click;

            // Capture events from the portals dual list box
            portalsDualListBox.AddAllButtonClick += portalsDualListBox_AddAllButtonClick;
            portalsDualListBox.AddButtonClick += portalsDualListBox_AddButtonClick;
            portalsDualListBox.RemoveButtonClick += portalsDualListBox_RemoveButtonClick;
            // The dual list box looks up its own captions in this control's resource file.
            portalsDualListBox.LocalResourceFile = LocalResourceFile;

            // Set the timeout to an hour 
            AJAX.GetScriptManager(Page).AsyncPostBackTimeout = Timeout;
        }

        /// <summary>
        /// The events are raised on postbacks too, because the click handlers that follow Load read
        /// Model.PortalGroup and the portal lists.
        /// </summary>
        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);

            if (GetPortalGroup != null)
            {
                GetPortalGroup(this, EventArgs.Empty);
            }

            if (GetAvailablePortals != null)
            {
                GetAvailablePortals(this, EventArgs.Empty);
            }

            // On a postback the controls already hold the user's posted values. Refilling them
            // here would discard those edits.
            if (!IsPostBack)
            {
                nameTextBox.Text = Model.PortalGroup.PortalGroupName;
                descriptionTextBox.Text = Model.PortalGroup.PortalGroupDescription;
                domainTextBox.Text = Model.AuthenticationDomain;
                
                // If we're in edit mode, grab the name of the master portal
                if (!Model.IsAddMode)
                {
                    // In add mode the master is picked from the drop-down instead, so the name
                    // label is filled only when editing.
                    masterPortal.Text = Model.MasterPortal.PortalName;
                }

                availablePortalsList.DataSource = Model.AvailableMasterPortals;
                availablePortalsList.DataBind();

                // Set the member portal list
                portalsDualListBox.AvailableDataSource = Model.AvailableMemberPortals;
                portalsDualListBox.SelectedDataSource = Model.MemberPortals;
                
            }

            // Visibility is recomputed on every request because it depends on Model, which is
            // reloaded each time.
            SetVisibility();

            //Configure the progress bar
            ConfigureProgressBar();
        }

        /// <summary>
        /// Raises AddPortal once per available member portal, passing the PortalInfo itself with
        /// PortalId -1. For three portals this gives PortalNo 1, 2, 3, each with TotalPortals 3.
        /// Unlike the single add, it sets no progress context and no timeout.
        /// </summary>
        private void portalsDualListBox_AddAllButtonClick(object sender, EventArgs e)
        {
            if (AddPortal != null)
            {
                int portalNo = 0;
                foreach (PortalInfo availablePortal in Model.AvailableMemberPortals)
                {
                    AddPortal(this, new PortalEventArgs
                                   {
                                       PortalNo = ++portalNo, 
                                       PortalGroup = Model.PortalGroup, 
                                       Portal = availablePortal, 
                                       PortalId = -1, 
                                       TotalPortals = Model.AvailableMemberPortals.Count
                                   });
                }
            }

            // The list box is rebound from whatever Model holds after the subscribers have run.
            BindPortalDualList();
        }

        /// <summary>
        /// e.Items holds the selected item values, each parsed as a portal id. When e.Items is
        /// null, only the rebind happens.
        /// </summary>
        private void portalsDualListBox_AddButtonClick(object sender, DualListBoxEventArgs e)
        {

            if (e.Items != null)
            {
                // Increase the timeout in case we are moving a large amount of users
                int originalScriptTimeout = Server.ScriptTimeout;
                // The original timeout is saved above and restored after the loop, so the longer
                // limit covers only this batch.
                Server.ScriptTimeout = Timeout;

                // This is the request's progress context, which the progress area on the page
                // displays.
                RadProgressContext context = RadProgressContext.Current;

                //Can't calculate a speed
                context.Speed = "N/A";

                if (AddPortal != null)
                {
                    int totalPortals = e.Items.Count;
                    int currentPortal = 0;
                    foreach (string item in e.Items)
                    {
                        //Update progress bar
                        ++currentPortal;
                        context.PrimaryTotal = totalPortals;
                        // The value counts portals already finished. For 4 items it reports 0, 1,
                        // 2, 3 while items 1 to 4 are processed.
                        context.PrimaryValue = currentPortal - 1;

                        AddPortal(this,
                                  new PortalEventArgs
                                      {
                                          PortalGroup = Model.PortalGroup,
                                          Portal = null,
                                          PortalId = Int32.Parse(item),
                                          PortalNo = currentPortal,
                                          TotalPortals = totalPortals
                                      });
                    }
                }
                // Restored only after every item has been raised, including when
                // RemovePortal/AddPortal had no subscriber.
                Server.ScriptTimeout = originalScriptTimeout;
            }

            BindPortalDualList();
        }

        /// <summary>
        /// Mirrors the add handler, but raises RemovePortal and also passes the "copy users"
        /// checkbox state for each portal.
        /// </summary>
        private void portalsDualListBox_RemoveButtonClick(object sender, DualListBoxEventArgs e)
        {
            if (e.Items != null)
            {
                // Increase the timeout in case we are moving a large amount of users
                int originalScriptTimeout = Server.ScriptTimeout;
                Server.ScriptTimeout = Timeout;

                RadProgressContext context = RadProgressContext.Current;

                //Can't calculate a speed
                context.Speed = "N/A";

                if (RemovePortal != null)
                {
                    int totalPortals = e.Items.Count;
                    int currentPortal = 0;
                    foreach (string item in e.Items)
                    {
                        //Update progress bar
                        ++currentPortal;
                        context.PrimaryTotal = totalPortals;
                        // As in add, this is the number of portals done before the current one.
                        context.PrimaryValue = currentPortal - 1;

                        RemovePortal(this,
                                     new PortalEventArgs
                                         {
                                             PortalGroup = Model.PortalGroup,
                                             Portal = null,
                                             PortalId = Int32.Parse(item),
                                             PortalNo = currentPortal,
                                             TotalPortals = totalPortals,
                                             CopyUsers = copyUsers.Checked
                                         });
                    }
                }
                // Puts back the script timeout saved before the loop.
                Server.ScriptTimeout = originalScriptTimeout;
            }

            BindPortalDualList();
        }

        /// <summary>
        /// Reassigns both sides from Model and binds them explicitly. The add and remove handlers
        /// call this so the lists reflect Model after the change.
        /// </summary>
        private void BindPortalDualList()
        {
            portalsDualListBox.AvailableDataSource = Model.AvailableMemberPortals;
            portalsDualListBox.SelectedDataSource = Model.MemberPortals;
            portalsDualListBox.DataBind();
        }

        /// <summary>
        /// Raises save without consulting Page.IsValid.
        /// </summary>
        private void createButton_Click(object sender, EventArgs e)
        {
            OnSave(this);
        }

        private void updateButton_Click(object sender, EventArgs e)
        {
            // Saves only when all page validators passed.
            if (Page.IsValid)
            {
                OnSave(this);
            }
        }

        /// <summary>
        /// The delete args carry a group rebuilt from the form, so its id comes from
        /// Model.PortalGroup.
        /// </summary>
        private void deleteButton_Click(object sender, EventArgs e)
        {
            if (DeletePortalGroup != null)
            {
                DeletePortalGroup(this, new PortalGroupEventArgs {PortalGroup = BindPortalGroup()});
            }
        }

        #endregion
    }

}
