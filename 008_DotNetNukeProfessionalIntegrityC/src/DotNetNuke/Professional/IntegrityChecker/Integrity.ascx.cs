/*
 * Web user control that serves as the integrity view: its constructor builds an IntegrityPresenter
 * around itself, and the presenter subscribes to this control's Load event through IView.Load.
 * When Load fires, the presenter checks the core file database and pushes results back through the
 * write-only setters below, which fill labels and assign repeater data sources. The presenter then
 * calls DataBind, so the repeaters render only after every source has been set. The trust setter
 * switches the multi-view between the trusted panel, which shows issuer and file lists, and the
 * error panel.
 */
using System;
using System.Collections.Generic;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using DotNetNuke.Services.Localization;
using DotNetNuke.Professional.FileIntegrity;
using DotNetNuke.Professional.IntegrityChecker.FileIntegrity;
using DotNetNuke.Framework;

namespace DotNetNuke.Professional.IntegrityChecker
{
    public class Integrity : DotNetNuke.Professional.IntegrityChecker.FileIntegrity.ViewBase,
                         IIntegrityView
    {
        protected HtmlGenericControl divExpand;
        protected MultiView trustedMultiView;
        protected System.Web.UI.WebControls.View notTrustedView;
        protected Label errorTextLabel;
        protected System.Web.UI.WebControls.View trustedView;
        protected Label trustedTextLabel;
        protected UserControl issuerLabel;
        protected Label issuerTextLabel;
        protected UserControl issuerLocationLabel;
        protected Label issuerLocationTextLabel;
        protected Label lblUnModified;
        protected Repeater unmodifiedFilesList;
        protected Label lblModified;
        protected Repeater modifiedFilesList;
        protected Label lblMissing;
        protected Repeater missingFilesList;
        protected Label lblNew;
        protected Repeater newFileList;

        private IntegrityPresenter _presenter;
        private bool _trusted;

        /// <summary>
        /// The presenter's base constructor subscribes to Load during this call, so the handler is
        /// in place before the page raises Load.
        /// </summary>
        public Integrity()
        {
            _presenter = new IntegrityPresenter(this);
        }

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            jQuery.RequestDorvatorPluginsRegistration();
        }

        #region IIntegrityView Members

        public bool IsIssuerTrusted
        {
            set
            {
                // True reveals the expandable section and the trusted panel with its localized
                // message; false hides that section and shows the invalid-database message
                // instead.
                if (value)
                {
                    divExpand.Visible = true;
                    trustedMultiView.SetActiveView(trustedView);
                    trustedTextLabel.Text = Localization.GetString("FileIntegrityDatabaseOk.Message", LocalResourceFile);
                }
                else
                {
                    divExpand.Visible = false;
                    trustedMultiView.SetActiveView(notTrustedView);
                    errorTextLabel.Text = Localization.GetString("FileIntegrityDatabaseInvalid.Message", LocalResourceFile);
                }
                _trusted = value;
            }
        }

        public FileIssuerInfo Issuer
        {
            set
            {
                issuerTextLabel.Text = value.Issuer;
                issuerLocationTextLabel.Text = value.IssuerLocation;
            }
        }

        public SignedFileCollection MissingFiles
        {
            set
            {
                // The localized "missing" string is a format whose {0} receives the file count;
                // the data source is only bound later, when the presenter calls DataBind, and the
                // other list setters follow the same pattern.
                lblMissing.Text = string.Format(Localization.GetString("missing", LocalResourceFile), value.Count);
                missingFilesList.DataSource = value;
            }
        }

        public SignedFileCollection ModifiedFiles
        {
            set
            {
                lblModified.Text = string.Format(Localization.GetString("modified", LocalResourceFile), value.Count);
                modifiedFilesList.DataSource = value;
            }
        }

        public SignedFileCollection UnModifiedFiles
        {
            set
            {
                lblUnModified.Text = string.Format(Localization.GetString("unmodified", LocalResourceFile), value.Count);
                unmodifiedFilesList.DataSource = value;
            }
        }

        public List<string> NewFiles
        {
            set
            {
                lblNew.Text = string.Format(Localization.GetString("newfiles", LocalResourceFile), value.Count);
                newFileList.DataSource = value;
            }
        }

        public bool CanVerifyCertificate
        {
            set
            {
            }
        }

        public bool FailedToLoadDb
        {
            set
            {
                // Only true has an effect, adding a red error message to the module; false leaves
                // the page unchanged.
                if (value)
                {
                    DotNetNuke.UI.Skins.Skin.AddModuleMessage(this, Localization.GetString("LoadDatabase.Error", LocalResourceFile),
                                                              DotNetNuke.UI.Skins.Controls.ModuleMessage.ModuleMessageType.RedError);
                }
            }
        }

        /// <summary>
        /// Forwards IView.Load subscriptions to the control's Load event, so the presenter's
        /// handler runs in the normal page Load phase.
        /// </summary>
        event EventHandler IView.Load
        {
            add { Load += value; }
            remove { Load -= value; }
        }

        #endregion
    }
}
