using System;
using System.Globalization;
using System.Reflection;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Professional.Commerce.Utilities;

namespace DotNetNuke.Professional.Commerce
{
    /// <summary>
    /// Base of the control panel's views: the module context, the store settings, the view's
    /// parameter (an id) and the helpers that turn posted forms into objects.
    /// </summary>
    public class CommerceControlPanelBase : PortalModuleBase
    {

        /// <summary>The view's parameter, handed in by the control panel (e.g. the id to edit).</summary>
        public string Params { get; set; }

        /// <summary>The store's settings as saved now (read through the settings cache).</summary>
        public new CommerceSettings Settings
        {
            get { return new CommerceSettings(PortalId, ModuleId); }
        }

        /// <summary>The store's date format for the client scripts.</summary>
        public string dateFormat
        {
            get { return string.IsNullOrEmpty(Settings.DateFormat) || Settings.DateFormat == "0" ? "MM/dd/yyyy" : Settings.DateFormat; }
        }

        /// <summary>Writes the control's output with its [RESX:key] tokens replaced by the store's texts.</summary>
        protected override void Render(System.Web.UI.HtmlTextWriter writer)
        {
            System.IO.StringWriter output = new System.IO.StringWriter();
            base.Render(new System.Web.UI.HtmlTextWriter(output));
            writer.Write(Localization.LocalizeControl(output.ToString()));
        }

        public string FormatDateTime(DateTime dt, bool shortDate)
        {
            return Format.FormatDateTime(dt, PortalId, ModuleId, shortDate);
        }

        public string FormatMoney(decimal amount)
        {
            return Format.FormatMoney(amount, Settings.Currency);
        }

        public string GetSharedResource(string key)
        {
            return Localization.GetSharedResource(key, true);
        }

        /// <summary>
        /// Sets each public property of the object whose name is a posted form field; money is read in
        /// the store's currency.
        /// </summary>
        public object FillObjectFromRequest(object obj, string currency)
        {
            foreach (PropertyInfo p in obj.GetType().GetProperties())
            {
                string value = Request.Form[p.Name];
                if (value == null || !p.CanWrite)
                {
                    continue;
                }
                try
                {
                    p.SetValue(obj, JSON.ConvertValue(value, p.PropertyType, currency), null);
                }
                catch (FormatException)
                {
                }
            }
            return obj;
        }
    }
}
