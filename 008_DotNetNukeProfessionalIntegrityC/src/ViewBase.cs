/*
 * Adapts a licensed module control to IView by explicitly forwarding the postback flag, DataBind
 * and Load event to the control's own members.
 */
using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Professional.IntegrityChecker;
using DotNetNuke.Professional.Entities.Modules;
using DotNetNuke.Services.Localization;

namespace DotNetNuke.Professional.IntegrityChecker.FileIntegrity
{
    public abstract class ViewBase : LicensedModuleBase, IView
    {
        private bool IsPostBackImpl
        {
            get { return IsPostBack; }
        }

        bool IView.IsPostBack
        {
            get { return IsPostBackImpl; }
        }

        void IView.DataBind()
        {
            DataBindImpl();
        }

        private void DataBindImpl()
        {
            base.DataBind();
        }
        event EventHandler IView.Load
        {
            add { Load += value; }
            remove { Load -= value; }
        }

        /// <summary>
        /// Calling OnLoad fires the control's Load event and with it every handler subscribed
        /// through IView.Load, such as a presenter's.
        /// </summary>
        public void LoadImpl_RaiseEvent(object sender, EventArgs e)
        {
            OnLoad(e);
        }
    }
}
