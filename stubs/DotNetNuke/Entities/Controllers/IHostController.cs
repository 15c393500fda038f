// Stand-in for the platform's host settings contract.
namespace DotNetNuke.Entities.Controllers
{
    public partial interface IHostController
    {
        bool GetBoolean(string key, bool defaultValue);
        void Update(string key, string value);
    }
}
