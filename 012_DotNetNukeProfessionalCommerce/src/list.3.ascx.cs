/*
 * Products list control whose empty Page_Load adds no behavior to its base.
 */
using System;


namespace DotNetNuke.Professional.Commerce
{
    public class admin_products_list : DotNetNuke.Professional.Commerce.CommerceControlPanelBase
    {
        protected void Page_Load(object sender, System.EventArgs e)
        { }
    }
}
