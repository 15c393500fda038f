// Stand-in for the platform's Application: the running application's edition (description and SKU).
namespace DotNetNuke.Application
{
    public partial class Application
    {
        public virtual string Description
        {
            get { return "Community Edition"; }
        }

        public virtual string SKU
        {
            get { return "DCE"; }
        }
    }
}
