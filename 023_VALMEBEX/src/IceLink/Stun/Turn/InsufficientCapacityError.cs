using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Insufficient Capacity error.
	/// </summary>
	[ComVisible(true)]
	public class InsufficientCapacityError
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
				Message = "Server responded with 508 Insufficient Capacity.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 508 Insufficient Capacity error.
		/// </summary>
		public InsufficientCapacityError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 508 Insufficient Capacity error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
        public InsufficientCapacityError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnInsufficientCapacity, message)
		{
		}
	}
}
