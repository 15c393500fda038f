// Stand-in for the platform's ListInfoCollection: the lists found.
using System.Collections;

namespace DotNetNuke.Common.Lists
{
    public partial class ListInfoCollection : ArrayList
    {
    }
}
