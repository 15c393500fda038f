// Stand-in for the platform's base of a business controller that gives search documents for its modules.
using System;
using System.Collections.Generic;
using DotNetNuke.Services.Search.Entities;

namespace DotNetNuke.Entities.Modules
{
    public abstract partial class ModuleSearchBase
    {
        public abstract IList<SearchDocument> GetModifiedSearchDocuments(ModuleInfo moduleInfo, DateTime beginDateUtc);
    }
}
