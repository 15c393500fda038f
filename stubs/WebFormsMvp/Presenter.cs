// Stand-in for WebFormsMvp.Presenter<TView>: holds its view and the request it answers.
using System.Web;

namespace WebFormsMvp
{
    public abstract partial class Presenter<TView> : IPresenter where TView : class, IView
    {
        protected Presenter(TView view)
        {
            View = view;
        }

        public TView View { get; private set; }

        public HttpContextBase HttpContext { get; set; }

        public HttpRequestBase Request
        {
            get { return HttpContext.Request; }
        }

        public HttpResponseBase Response
        {
            get { return HttpContext.Response; }
        }
    }
}
