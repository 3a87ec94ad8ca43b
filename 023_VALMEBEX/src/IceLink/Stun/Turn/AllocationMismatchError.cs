using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Allocation Mismatch error.
	/// </summary>
	[ComVisible(true)]
	public class AllocationMismatchError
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
				Message = "Server responded with 437 Allocation Mismatch.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 437 Allocation Mismatch error.
		/// </summary>
		public AllocationMismatchError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 437 Allocation Mismatch error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
		public AllocationMismatchError(string message)
			: base(VALMEBEX.IceLink.ErrorCode.StunTurnAllocationMismatch, message)
		{
		}
	}
}
