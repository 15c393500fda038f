namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// The rights of a role on a category (dl_CategoryDORVATORRoleAssoc).
    /// </summary>
    public class DocumentLibraryInfoCategoryDORVATORRole
    {
        public string DORVATORRoleName { get; set; }
        public bool View { get; set; }
        public bool Add { get; set; }
        public bool Edit { get; set; }
        public bool Delete { get; set; }
        public bool Moderate { get; set; }
        public bool ChangeSecurity { get; set; }
    }
}
