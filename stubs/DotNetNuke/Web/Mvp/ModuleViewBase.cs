// Stand-in for the platform's MVP module control: binds its presenter when it starts, raises
// Initialize, and data-binds itself before rendering unless AutoDataBind is off.
using System;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.UI.Modules;
using WebFormsMvp.Binder;

namespace DotNetNuke.Web.Mvp
{
    public abstract partial class ModuleViewBase : PortalModuleBase, IModuleViewBase
    {
        protected ModuleViewBase()
        {
            AutoDataBind = true;
        }

        public event EventHandler Initialize;

        public bool AutoDataBind { get; set; }

        public bool ThrowExceptionIfNoPresenterBound
        {
            get { return true; }
        }

        public ModuleInstanceContext ModuleContext
        {
            get { return new ModuleInstanceContext(this); }
        }

        public void ProcessModuleLoadException(Exception ex)
        {
            Exceptions.ProcessModuleLoadException(this, ex);
        }

        /// <summary>
        /// Initialize fires in this control's OnInit and binding in its OnPreRender; the platform's
        /// view waits for the page's InitComplete and PreRenderComplete.
        /// </summary>
        protected override void OnInit(EventArgs e)
        {
            PresenterBinder.Bind(this, Context);
            base.OnInit(e);
            if (Initialize != null)
            {
                Initialize(this, e);
            }
        }

        protected override void OnPreRender(EventArgs e)
        {
            base.OnPreRender(e);
            if (AutoDataBind)
            {
                DataBind();
            }
        }
    }
}
