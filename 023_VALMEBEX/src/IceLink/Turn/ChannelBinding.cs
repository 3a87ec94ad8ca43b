/*
 * Records one binding from a channel number to a peer address, with a 600-second deadline set at
 * creation and pushed out again by each ExtendTimeToExpiry call.
 */
using System;

namespace VALMEBEX.IceLink.Turn
{
	internal class ChannelBinding
	{
		private DateTime Expires;

		public TransportAddress Address { get; private set; }

		public int ChannelNumber { get; private set; }

		/// <summary>
		/// Whole seconds left, truncated toward zero and negative once past due: 2.5 s left gives
		/// 2, and 2.5 s overdue gives -2.
		/// </summary>
		public int TimeToExpiry
		{
			get
			{
				return (int)((Expires.Ticks - DateTime.UtcNow.Ticks) / TimeSpan.TicksPerSecond);
			}
		}

		public bool IsExpired
		{
			get
			{
				return (DateTime.UtcNow.Ticks > Expires.Ticks);
			}
		}

		public ChannelBinding(TransportAddress address, int channelNumber)
		{
			Address = address;
			ChannelNumber = channelNumber;

			ExtendTimeToExpiry();
		}

		public void ExtendTimeToExpiry()
		{
			SetTimeToExpiry(600); // 10 minutes
		}

		private void SetTimeToExpiry(int timeToExpiry)
		{
			Expires = DateTime.UtcNow.AddSeconds(timeToExpiry);
		}

		public override string ToString()
		{
			return String.Format("{0}:{1}", ChannelNumber.ToString(), Address.ToString());
		}
	}
}
