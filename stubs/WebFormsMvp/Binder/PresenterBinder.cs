// Stand-in for WebFormsMvp's presenter binder: finds a view's presenter (by attribute, else by
// convention: view "XxxView" in "...Views" or its own namespace gives presenter "XxxPresenter" in
// "...Presenters" or the same namespace) and creates it with the view.
using System;
using System.Linq;
using System.Reflection;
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
                var binding = (PresenterBindingAttribute) type.GetCustomAttributes(typeof(PresenterBindingAttribute), true).FirstOrDefault();
                if (binding != null)
                {
                    return binding.PresenterType;
                }
                if (type.IsGenericType || !type.Name.EndsWith("View", StringComparison.Ordinal) || type.Namespace == null)
                {
                    continue;
                }
                string name = type.Name.Substring(0, type.Name.Length - "View".Length) + "Presenter";
                string ns = type.Namespace;
                string[] candidates =
                    {
                        ns.EndsWith(".Views", StringComparison.Ordinal) ? ns.Substring(0, ns.Length - "Views".Length) + "Presenters." + name : null,
                        ns + "." + name,
                        ns + ".Presenters." + name
                    };
                Assembly assembly = type.Assembly;
                Type found = candidates.Where(c => c != null).Select(c => assembly.GetType(c)).FirstOrDefault(t => t != null);
                if (found != null)
                {
                    return found;
                }
            }
            return null;
        }
    }
}
