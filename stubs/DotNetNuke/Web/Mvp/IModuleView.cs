// Stand-in for the platform's MVP module view with a model.
using WebFormsMvp;

namespace DotNetNuke.Web.Mvp
{
    public partial interface IModuleView<TModel> : IModuleViewBase, IView<TModel> where TModel : class, new()
    {
    }
}
