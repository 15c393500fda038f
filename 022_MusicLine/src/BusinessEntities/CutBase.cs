/*
 * Plain record for one cut, holding its AlbumId, CutNumber, title and length in whole seconds.
 */
using CalteTec.Framework;
using CalteTec.Framework.DAL;

namespace MusicLine.BusinessEntities
{
	public class CutBase : AbstractInfo
	{
		public int AlbumId { get; set; }
		public int CutNumber { get; set; }
		public string Title { get; set; }
		public int LengthInSeconds { get; set; }

	} // End Class
} // End Namespace
