// Stand-in for the platform's MVP module presenter of a view with a model.
namespace DotNetNuke.Web.Mvp
{
    public abstract partial class ModulePresenter<TView, TModel> : ModulePresenterBase<TView>
        where TView : class, IModuleView<TModel>
        where TModel : class, new()
    {
        protected ModulePresenter(TView view) : base(view)
        {
        }
    }
}
