// Stand-in for the platform's Host (part 021): the host's list of allowed file extensions.
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Services.FileSystem;

namespace DotNetNuke.Entities.Host
{
    public partial class Host
    {
        public static FileExtensionWhitelist AllowedExtensionWhitelist
        {
            get { return new FileExtensionWhitelist(HostController.Instance.GetString("FileExtensions")); }
        }
    }
}
