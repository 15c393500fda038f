// Stand-in for the platform's MVP module control with a model (created on first use).
using WebFormsMvp;

namespace DotNetNuke.Web.Mvp
{
    public abstract partial class ModuleView<TModel> : ModuleViewBase, IModuleView<TModel> where TModel : class, new()
    {
        private TModel _model;

        public TModel Model
        {
            get { return _model ?? (_model = new TModel()); }
            set { _model = value; }
        }
    }
}
