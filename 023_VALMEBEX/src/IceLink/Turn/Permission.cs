/*
 * Records a permission for one remote IP address string, valid for one day from creation or from
 * the latest ExtendTimeToExpiry call.
 */
using System;

namespace VALMEBEX.IceLink.Turn
{
	internal class Permission
	{
		private DateTime Expires;

		public string Address { get; private set; }

		/// <summary>
		/// Same whole-second truncation as ChannelBinding, negative once expired.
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

		public Permission(string address)
		{
			Address = address;
			ExtendTimeToExpiry();
		}

		public void ExtendTimeToExpiry()
		{
			// 24 * 60 * 60 = 86400 seconds.
			SetTimeToExpiry(24 * 60 * 60); // one day
		}

		private void SetTimeToExpiry(int timeToExpiry)
		{
			Expires = DateTime.UtcNow.AddSeconds(timeToExpiry);
		}

		public override string ToString()
		{
			return Address;
		}
	}
}
