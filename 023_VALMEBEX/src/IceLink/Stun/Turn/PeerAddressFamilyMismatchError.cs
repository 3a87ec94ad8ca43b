using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Peer Address Family Mismatch error.
	/// </summary>
	[ComVisible(true)]
	public class PeerAddressFamilyMismatchError
		: Error
	{
		/// <summary>
		/// Builds "code message" and stores the default text in Message when none was given.
		/// </summary>
		public override string GetDescription()
		{
			var result = Code.ToString();
			if (Message == null)
			{
				Message = "Server responded with 443 Peer Address Family Mismatch.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 443 Peer Address Family Mismatch error.
		/// </summary>
		public PeerAddressFamilyMismatchError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 443 Peer Address Family Mismatch error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public PeerAddressFamilyMismatchError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnPeerAddressFamilyMismatch, message)
		{
		}
	}
}
