// Stand-in for the platform's MVP module presenter: answers its view's events with the module's
// context (ids, rights, resources) taken when the view starts.
using System;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Modules;
using DotNetNuke.Web.Validators;
using WebFormsMvp;

namespace DotNetNuke.Web.Mvp
{
    public abstract partial class ModulePresenterBase<TView> : Presenter<TView> where TView : class, IModuleViewBase
    {
        protected ModulePresenterBase(TView view) : base(view)
        {
            Validator = new Validator();
            view.Initialize += (sender, e) => OnInit();
            // OnLoad always runs here; the platform's presenter first checks its access policy and
            // also fills portal, user and post-back values.
            view.Load += (sender, e) => OnLoad();
        }

        public ModuleInstanceContext ModuleContext { get; set; }

        public int TabId { get; set; }

        public int ModuleId { get; set; }

        public bool IsEditable { get; set; }

        public string LocalResourceFile { get; set; }

        public Validator Validator { get; set; }

        protected virtual void OnInit()
        {
            ModuleContext = View.ModuleContext;
            TabId = ModuleContext.TabId;
            ModuleId = ModuleContext.ModuleId;
            IsEditable = ModuleContext.IsEditable;
            LocalResourceFile = View.LocalResourceFile;
        }

        protected virtual void OnLoad()
        {
        }

        public virtual void ProcessModuleLoadException(Exception ex)
        {
            View.ProcessModuleLoadException(ex);
        }

        public string LocalizeString(string key)
        {
            return Localization.GetString(key, LocalResourceFile);
        }
    }
}
