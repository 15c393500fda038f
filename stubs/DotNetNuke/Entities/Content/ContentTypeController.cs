// Stand-in for the platform's ContentTypeController: the kinds of content items (table ContentTypes).
using System.Linq;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Data;

namespace DotNetNuke.Entities.Content
{
    public partial class ContentTypeController
    {
        public IQueryable<ContentType> GetContentTypes()
        {
            return CBO.FillCollection<ContentType>(DataProvider.Instance().Query("SELECT ContentTypeID AS ContentTypeId, ContentType FROM ContentTypes")).AsQueryable();
        }
    }
}
