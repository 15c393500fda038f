// Stand-in for WebFormsMvp's presenter binder: finds a view's presenter by convention (view
// "XxxView" in "...Views" gives presenter "XxxPresenter" in "...Presenters") and creates it with the view.
using System;
using System.Web;

namespace WebFormsMvp.Binder
{
    public static partial class PresenterBinder
    {
        public static IPresenter Bind(IView view, HttpContext context)
        {
            Type presenterType = FindPresenterType(view.GetType());
            if (presenterType == null)
            {
                if (view.ThrowExceptionIfNoPresenterBound)
                {
                    throw new InvalidOperationException("No presenter could be found for the view " + view.GetType().FullName + ".");
                }
                return null;
            }
            var presenter = (IPresenter) Activator.CreateInstance(presenterType, view);
            presenter.HttpContext = new HttpContextWrapper(context);
            return presenter;
        }

        private static Type FindPresenterType(Type viewType)
        {
            // The page compiler's class (namespace ASP) derives from the code-behind class: walk up.
            for (Type type = viewType; type != null && type != typeof(object); type = type.BaseType)
            {
                if (type.Namespace == null || !type.Namespace.EndsWith(".Views", StringComparison.Ordinal)
                    || !type.Name.EndsWith("View", StringComparison.Ordinal))
                {
                    continue;
                }
                string ns = type.Namespace;
                Type found = type.Assembly.GetType(ns.Substring(0, ns.Length - "Views".Length) + "Presenters."
                    + type.Name.Substring(0, type.Name.Length - "View".Length) + "Presenter");
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }
    }
}
