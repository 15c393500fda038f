/*
 * Plain artist record: a numeric identifier and a name, no behavior.
 */
using CalteTec.Framework;
using CalteTec.Framework.DAL;

namespace MusicLine.BusinessEntities
{
	public class ArtistBase : AbstractInfo
	{
		public int ArtistId { get; set; }
		public string Name { get; set; }

	} // End Class
} // End Namespace
