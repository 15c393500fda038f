/*
 * The same ten boolean rights as the role variant, keyed by a user id rather than a role name; it
 * has no logic of its own.
 */
namespace DotNetNuke.Professional.DocumentLibrary
{
    /// <summary>
    /// The rights of a user on a folder (dl_FolderDORVATORUserAssoc).
    /// </summary>
    public class DocumentLibraryInfoFolderDORVATORUser
    {
        public int DORVATORUserId { get; set; }
        public bool View { get; set; }
        public bool Add { get; set; }
        public bool Edit { get; set; }
        public bool Delete { get; set; }
        public bool Track { get; set; }
        public bool Moderate { get; set; }
        public bool ChangeSecurity { get; set; }
        public bool AddDoc { get; set; }
        public bool EditDoc { get; set; }
        public bool TrackDoc { get; set; }
    }
}
