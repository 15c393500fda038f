/*
 * Plain album record that points to its artist through ArtistId and stores running time in whole
 * seconds.
 */
using CalteTec.Framework;
using CalteTec.Framework.DAL;

namespace MusicLine.BusinessEntities
{
	public class AlbumBase : AbstractInfo
	{
		public int AlbumId { get; set; }
		public int ArtistId { get; set; }
		public string Title { get; set; }
		public int LengthInSeconds { get; set; }

	} // End Class
} // End Namespace
