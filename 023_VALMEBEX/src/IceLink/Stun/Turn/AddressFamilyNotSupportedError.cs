using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Address Family Not Supported error.
	/// </summary>
	[ComVisible(true)]
	public class AddressFamilyNotSupportedError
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
				Message = "Server responded with 440 Address Family Not Supported.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 440 Address Family Not Supported error.
		/// </summary>
		public AddressFamilyNotSupportedError()
            : this (null)
		{

		}

		/// <summary>
		/// Constructs a new 440 Address Family Not Supported error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
        public AddressFamilyNotSupportedError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunAddressFamilyNotSupported, message)
		{
		}
	}
}
