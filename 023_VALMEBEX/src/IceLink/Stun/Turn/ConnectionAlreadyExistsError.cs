using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Connection Already Exists error.
	/// </summary>
	[ComVisible(true)]
	public class ConnectionAlreadyExistsError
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
				Message = "Server responded with 446 Connection Already Exists.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 446 Connection Already Exists error.
		/// </summary>
		public ConnectionAlreadyExistsError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 446 Connection Already Exists error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public ConnectionAlreadyExistsError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnConnectionAlreadyExists, message)
		{
		}
	}
}
