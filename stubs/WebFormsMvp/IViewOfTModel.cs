// Stand-in for WebFormsMvp.IView<TModel>: a view with a model that its presenter fills.
namespace WebFormsMvp
{
    public partial interface IView<TModel> : IView where TModel : class, new()
    {
        TModel Model { get; set; }
    }
}
