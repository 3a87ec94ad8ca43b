using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Wrong Credentials error.
	/// </summary>
	[ComVisible(true)]
	public class WrongCredentialsError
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
				Message = "Server responded with 441 Wrong Credentials.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 441 Wrong Credentials error.
		/// </summary>
		public WrongCredentialsError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 441 Wrong Credentials error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public WrongCredentialsError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnWrongCredentials, message)
		{
		}
	}
}
