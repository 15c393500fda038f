using System;

namespace DotNetNuke.Professional.Commerce.Files
{
    /// <summary>A file sold with products; its content is kept in the store's database.</summary>
    public class FileInfo
    {
        public Guid FileId { get; set; }
        public string FileName { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public bool RequiresAgreement { get; set; }
        public bool RequiresRole { get; set; }
        public bool IsDeleted { get; set; }
        public byte[] FileData { get; set; }
        public int FileSize { get; set; }
        public string ContentType { get; set; }
        public int PortalId { get; set; }
    }
}
