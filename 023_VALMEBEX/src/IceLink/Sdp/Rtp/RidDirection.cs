using System.Runtime.InteropServices;

using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	/// <summary>
	/// A Rid direction.
	/// </summary>
	[ComVisible(true)]
	public class RidDirection
	{
		/// <summary>
		/// Represents the send direction.
		/// </summary>
		public static string Send
		{
			get
			{
				// These tokens have the same values as the SimulcastDirection ones but belong to a
				// separate type, so changing one set does not change the other.
				return "send";
			}
		}

		/// <summary>
		/// Represents the receive direction.
		/// </summary>
		public static string Receive
		{
			get
			{
				return "recv";
			}
		}
	}
}
