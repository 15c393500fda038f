/*
 * Points the product repeater at the module's ProductTemplate setting when that setting exists and
 * is not empty; otherwise the repeater keeps its own template path.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Web.UI.HtmlControls;
using System.Collections;
using DotNetNuke.Entities.Modules;

namespace DotNetNuke.Professional.Commerce
{
    public class view_product_list : CartBase
    {
        protected DotNetNuke.Professional.Commerce.Controls.ProductRepeater rptProducts;

        protected void Page_Load(object sender, EventArgs e)
        {
            ModuleController objModules = new ModuleController();
            Hashtable hsh = objModules.GetModuleSettings(ModuleId);
            if (hsh.ContainsKey("ProductTemplate") && !string.IsNullOrEmpty(hsh["ProductTemplate"].ToString()))
                rptProducts.TemplatePath = hsh["ProductTemplate"].ToString();
        }
    }
}
