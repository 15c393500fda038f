// Stand-in for WebFormsMvp.PresenterBindingAttribute: names a view's presenter explicitly.
using System;

namespace WebFormsMvp
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = true)]
    public partial class PresenterBindingAttribute : Attribute
    {
        public PresenterBindingAttribute(Type presenterType)
        {
            PresenterType = presenterType;
        }

        public Type PresenterType { get; private set; }
    }
}
