// Stand-in for the platform's HostController, part 002: its contract.
namespace DotNetNuke.Entities.Controllers
{
    public partial class HostController : IHostController
    {
    }
}
