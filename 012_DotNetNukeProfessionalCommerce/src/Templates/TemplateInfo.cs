/*
 * Carries one template record as plain settable properties: its portal and module IDs, type
 * number, system flag, subject, title, three template text variants and creation and update times,
 * with no logic.
 */
using System;

namespace DotNetNuke.Professional.Commerce.Templates {

    public class TemplateInfo {

        #region Public Properties

        public int TemplateId { get; set; }
        public int PortalId { get; set; }
        public int ModuleId { get; set; }
        public int TemplateType { get; set; }
        public bool IsSystem { get; set; }
        public string Subject { get; set; }
        public string Title { get; set; }
        public string Template { get; set; }
        public string TemplateHTML { get; set; }
        public string TemplateText { get; set; }
        public DateTime DateCreated { get; set; }
        public DateTime DateUpdated { get; set; }

        #endregion

    }

}
