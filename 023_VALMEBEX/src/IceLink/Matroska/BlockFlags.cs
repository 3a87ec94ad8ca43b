/*
 * Flag byte values for a Block: the lacing mode sits in the bits masked by 0x06, and Invisible is
 * the separate bit 8.
 */
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class BlockFlags
	{
		public static byte NoLacing { get { return 0; } }

		public static byte XiphLacing { get { return 2; } }

		public static byte EbmlLacing { get { return 6; } }

		public static byte FixedSizeLacing { get { return 4; } }

		public static byte Invisible { get { return 8; } }
	}
}
