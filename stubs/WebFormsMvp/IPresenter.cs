// Stand-in for WebFormsMvp.IPresenter.
using System.Web;

namespace WebFormsMvp
{
    public partial interface IPresenter
    {
        HttpContextBase HttpContext { get; set; }
    }
}
