// Stand-in for the platform's search interface of a module's business controller.
using DotNetNuke.Services.Search;

namespace DotNetNuke.Entities.Modules
{
    public partial interface ISearchable
    {
        SearchItemInfoCollection GetSearchItems(ModuleInfo ModInfo);
    }
}
