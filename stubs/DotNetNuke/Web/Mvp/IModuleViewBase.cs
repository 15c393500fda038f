// Stand-in for the platform's MVP module view: a module control that a presenter is bound to.
using System;
using DotNetNuke.UI.Modules;
using WebFormsMvp;

namespace DotNetNuke.Web.Mvp
{
    public partial interface IModuleViewBase : IView
    {
        event EventHandler Initialize;

        bool AutoDataBind { get; set; }

        ModuleInstanceContext ModuleContext { get; }

        string LocalResourceFile { get; set; }

        void ProcessModuleLoadException(Exception ex);
    }
}
