// Stand-in for the platform's ContentType: a kind of content item (table ContentTypes).
using System;

namespace DotNetNuke.Entities.Content
{
    [Serializable]
    public partial class ContentType : ContentTypeMemberNameFixer
    {
        public int ContentTypeId { get; set; }
    }
}
