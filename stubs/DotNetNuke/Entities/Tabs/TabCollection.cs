// Stand-in for the platform's TabCollection: a portal's tabs keyed by TabID.
using System;
using System.Collections.Generic;

namespace DotNetNuke.Entities.Tabs
{
    [Serializable]
    public partial class TabCollection : Dictionary<int, TabInfo>
    {
    }
}
