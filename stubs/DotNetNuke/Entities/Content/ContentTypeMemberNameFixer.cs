// Stand-in for the platform's base of ContentType: it holds the ContentType name, which the class itself may not declare.
using System;

namespace DotNetNuke.Entities.Content
{
    [Serializable]
    public abstract partial class ContentTypeMemberNameFixer
    {
        public string ContentType { get; set; }
    }
}
