/*
 * Numeric values, from 0 to 3, for the algorithm field of a ContentCompression element.
 */
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class ContentCompAlgo
	{
		// http://www.zlib.net/
		public static long Zlib { get { return 0; } }

		// http://bizip2.sourceforge.net/
		public static long Bzlib { get { return 1; } }

		// http://www.oberhumer.com/opensource/lzo/
		public static long Lzo1x { get { return 2; } }

		// http://www.matroska.org/technical/specs/index.html
		public static long HeaderStriping { get { return 3; } }
	}
}
