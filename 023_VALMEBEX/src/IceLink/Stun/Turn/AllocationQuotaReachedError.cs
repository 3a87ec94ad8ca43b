using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Allocation Quota Reached error.
	/// </summary>
	[ComVisible(true)]
	public class AllocationQuotaReachedError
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
				Message = "Server responded with 486 Allocation Quota Reached.";
			}
			result += " " + Message.Trim();
			return result;
		}

		/// <summary>
		/// Constructs a new 486 Allocation Quota Reached error.
		/// </summary>
		public AllocationQuotaReachedError()
			: this(null)
		{

		}

		/// <summary>
		/// Constructs a new 486 Allocation Quota Reached error.
		/// </summary>
		/// <param name="message">A message to respond with.</param>
        public AllocationQuotaReachedError(string message)
            : base(VALMEBEX.IceLink.ErrorCode.StunTurnAllocationQuotaReached, message)
		{
		}
	}
}
