using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	/// <summary>
	/// Bit flags for ContentEncodingScope. They can be combined, for example 3 covers frames and
	/// codec private data.
	/// </summary>
	[ComVisible(true)]
	public class ContentEncodingScope
	{
		// All frame contents, excluding lace padding.
		public static long All { get { return 1; } }

		// The track's CodecPrivate data.
		public static long CodecPrivate { get { return 2; } }

		// The track's ContentCompression.
		public static long ContentCompressionInNextContentEncoding { get { return 4; } }
	}
}
