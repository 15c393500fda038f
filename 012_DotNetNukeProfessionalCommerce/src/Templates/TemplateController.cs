/*
 * Loads a module's e-mail templates from the data provider, either one by id or all of them as an
 * untyped ArrayList of TemplateInfo objects. Nothing is cached, so each call queries again.
 */
using System.Collections;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Professional.Commerce.Data;

namespace DotNetNuke.Professional.Commerce.Templates
{
    /// <summary>The store's e-mail templates.</summary>
    public class TemplateController
    {
        public TemplateInfo Template_Get(int TemplateId, int PortalId, int ModuleId)
        {
            return (TemplateInfo)CBO.FillObject(DataProvider.Instance().Templates_Get(TemplateId, PortalId, ModuleId), typeof(TemplateInfo));
        }

        public ArrayList Template_ArrayList(int PortalId, int ModuleId)
        {
            return CBO.FillCollection(DataProvider.Instance().Templates_List(PortalId, ModuleId), typeof(TemplateInfo));
        }
    }
}
