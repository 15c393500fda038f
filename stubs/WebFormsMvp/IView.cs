// Stand-in for WebFormsMvp.IView: a view that a presenter is bound to.
using System;

namespace WebFormsMvp
{
    public partial interface IView
    {
        event EventHandler Load;

        bool ThrowExceptionIfNoPresenterBound { get; }
    }
}
