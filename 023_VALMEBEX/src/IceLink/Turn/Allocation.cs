/*
 * Holds the server-side state of one TURN relay allocation for a client: its identity (transaction
 * id, reservation, client address, username, realm), an expiry timer, and the permissions and
 * channel bindings that decide which peers may use the relay. The constructor and Refresh both go
 * through UpdateTimeToExpiry, which records the lifetime in seconds and starts a timer that calls
 * onExpires with the client address. Code that adds permissions or bindings takes a per-list lock,
 * prunes expired entries and publishes a new array snapshot. The Has* lookups read that snapshot
 * without locking and skip expired entries themselves. Subclasses supply the relay socket's
 * addresses and port.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Turn
{
	internal abstract class Allocation
	{
		private const int MillisecondsPerSecond = 1000;

		/// <summary>
		/// Absolute UTC deadline that IsExpired compares against, whether or not the timer has
		/// fired.
		/// </summary>
		private DateTime Expires;
		/// <summary>
		/// Lifetime in seconds from the last constructor or Refresh call that rescheduled the
		/// timer.
		/// </summary>
		private long _LastLifetime;
		private Action1<TransportAddress> _OnExpires;
		private TimeoutTimer _ExpirationTimer;

		public DataBuffer TransactionId { get; private set; }

		public DataBuffer Reservation { get; private set; }

		public TransportAddress ClientAddress { get; private set; }

		public string Username { get; private set; }

		public string Realm { get; private set; }

		public long LastLifetime
		{
			get
			{
				return _LastLifetime;
			}
		}

		public bool IsExpired
		{
			get
			{
				return (DateTime.UtcNow.Ticks > Expires.Ticks);
			}
		}

		public Permission[] Permissions
		{
			get
			{
				return _Permissions;
			}
		}

		public ChannelBinding[] ChannelBindings
		{
			get
			{
				return _Channels;
			}
		}

		public abstract string LocalIPAddress { get; }

		public abstract string PublicIPAddress { get; }

		public abstract int LocalPort { get; }
		
		/// <summary>
		/// The lists are only touched under their locks. The arrays beside them are the snapshots
		/// given to readers and are replaced whole, never edited in place, so lock-free readers see
		/// either the old set or the new one.
		/// </summary>
		private List<Permission> _PermissionsList = new List<Permission>();
		private List<ChannelBinding> _ChannelBindingsList = new List<ChannelBinding>();
		private Permission[] _Permissions = new Permission[0];
		private ChannelBinding[] _Channels = new ChannelBinding[0];
		private object _PermissionsLock = new object();
		private object _ChannelBindingsLock = new object();
		
		public Allocation(DataBuffer transactionId, DataBuffer reservation, TransportAddress clientAddress, string username, string realm, long lifetime, Action1<TransportAddress> onExpires)
		{
			if (transactionId == null) throw new Exception("transactionId cannot be null");
			if (clientAddress == null) throw new Exception("clientAddress cannot be null");
			if (username == null) throw new Exception("username cannot be null");
			if (realm == null) throw new Exception("realm cannot be null");

			// The stored value is a new DataBuffer wrapped around ToArray with the original
			// endianness, not the caller's instance.
			TransactionId = (transactionId == null) ? transactionId : DataBuffer.Wrap(transactionId.ToArray(), transactionId.LittleEndian);
			Reservation = (reservation == null) ? reservation : DataBuffer.Wrap(reservation.ToArray(), reservation.LittleEndian);
			ClientAddress = clientAddress;
			Username = username;
			Realm = realm;
			_OnExpires = onExpires;

			UpdateTimeToExpiry(lifetime);
		}

		public bool Refresh(long lifetime)
		{
			return UpdateTimeToExpiry(lifetime);
		}

		/// <summary>
		/// Reschedules only when no timer exists yet or when Stop on the current timer returns
		/// true. Otherwise it returns false, and both the deadline and LastLifetime keep their old
		/// values. Example: a lifetime of 600 sets a deadline ten minutes out and starts a 600000
		/// ms timer.
		/// </summary>
		private bool UpdateTimeToExpiry(long lifetime)
		{
			if ((_ExpirationTimer == null) || (_ExpirationTimer.Stop()))
			{
				_LastLifetime = lifetime;
				Expires = DateTime.UtcNow.AddSeconds(lifetime);
				_ExpirationTimer = new TimeoutTimer(ExpiredCallback, null);
				// A failed Start is only logged and the method still returns true. Expires is
				// already set, so IsExpired still turns true on time.
				try
				{
					_ExpirationTimer.Start((int)(lifetime * MillisecondsPerSecond));
				}
				catch (Exception ex)
				{
					Log.Error("Could not start TURN allocation expiration timer.", ex);
				}
				return true;
			}
			return false;
		}

		/// <summary>
		/// The timer state is unused, and the callback receives the client address rather than the
		/// allocation.
		/// </summary>
		private void ExpiredCallback(object state)
		{
			if (_OnExpires != null)
			{
				_OnExpires(ClientAddress);
			}
		}

		/// <summary>
		/// Returns true when a permission was added and false when a live one for the same IP was
		/// refreshed. Expired entries met during the scan are removed, and i-- keeps the index on
		/// the element shifted into the freed slot. The snapshot is rebuilt only on add, so after a
		/// refresh it can still hold pruned entries; HasPermission filters those out by IsExpired.
		/// </summary>
		public bool AddPermission(string remoteIPAddress)
		{
			lock (_PermissionsLock)
			{
				for (int i = 0; i < _PermissionsList.Count; i++)
				{
					var perm = _PermissionsList[i];

					if (perm.IsExpired) // expire it
					{
						_PermissionsList.RemoveAt(i);
						i--; // move back
					}
					else if (perm.Address == remoteIPAddress) // matching permission found
					{
						perm.ExtendTimeToExpiry();
						return false;
					}
				}

				// no existing permission found, add a new one
				_PermissionsList.Add(new Permission(remoteIPAddress));
				_Permissions = _PermissionsList.ToArray();
			}
			return true;
		}

		/// <summary>
		/// Returns null on success or a BadRequestError on conflict with an active binding.
		/// Example: with channel 0x4000 bound to peer A, a request for 0x4000 and A refreshes it. A
		/// request for 0x4001 and A fails because A is bound elsewhere, and 0x4000 and B fails
		/// because the number is taken. Expired bindings are pruned during the scan and never
		/// conflict.
		/// </summary>
		public Stun.Error AddChannelBinding(TransportAddress xorRemoteAddress, int channelNumber, TransportAddress remoteAddress)
		{
			lock (_ChannelBindingsLock)
			{
				for (int i = 0; i < _ChannelBindingsList.Count; i++)
				{
					var chan = _ChannelBindingsList[i];

					if (chan.IsExpired) // expire it
					{
						_ChannelBindingsList.RemoveAt(i);
						i--; // move back
					}
					else // active channel binding
					{
						if ((chan.ChannelNumber == channelNumber) && (chan.Address.Equals(xorRemoteAddress))) // matching channel binding found
						{
							chan.ExtendTimeToExpiry();

							if (Log.IsDebugEnabled)
							{
								Log.Debug(String.Format("Extending {0}:{1} allocation channel binding for {2}.", xorRemoteAddress.IPAddress, channelNumber.ToString(), remoteAddress.ToString()));
							}

							return null;
						}
						else if (chan.Address.Equals(xorRemoteAddress)) // address is bound to a different channel number
						{
							var message = String.Format("Could not process channel-bind request for {0} - address is bound to a different channel number.", remoteAddress.ToString());
							if (Log.IsErrorEnabled)
							{
								Log.Error(message);
							}
							return new Stun.BadRequestError(message);
						}
						else if (chan.ChannelNumber == channelNumber) // channel is bound to a different address
						{
							var message = String.Format("Could not process channel-bind request for {0} - channel number is already in use.", remoteAddress.ToString());
							if (Log.IsErrorEnabled)
							{
								Log.Error(message);
							}
							return new Stun.BadRequestError(message);
						}
					}
				}

				// no existing channel binding found, add a new one
				_ChannelBindingsList.Add(new ChannelBinding(xorRemoteAddress, channelNumber));
				// A new binding also adds or refreshes a permission for the peer's IP, and the
				// permission lock is taken while the channel lock is held.
				_Channels = _ChannelBindingsList.ToArray();

				// add an implicit permission for this remote IP address
				AddPermission(xorRemoteAddress.IPAddress);
			}

			if (Log.IsDebugEnabled)
			{
				Log.Debug(String.Format("Adding {0}:{1} allocation channel binding for {2}.", xorRemoteAddress.IPAddress, channelNumber.ToString(), remoteAddress.ToString()));
			}

			return null;
		}

		public bool HasPermission(string remoteIPAddress)
		{
			foreach (var perm in _Permissions)
			{
				if ((perm.Address == remoteIPAddress) && (!perm.IsExpired))
				{
					return true;
				}
			}
			return false;
		}

		/// <summary>
		/// Returns the peer bound to a live channel number, or null when there is none.
		/// </summary>
		public TransportAddress HasChannelBindingNumber(int channelNumber)
		{
			foreach (var chan in _Channels)
			{
				if ((chan.ChannelNumber == channelNumber) && (!chan.IsExpired))
				{
					return chan.Address;
				}
			}
			return null;
		}

		/// <summary>
		/// Reverse lookup, where 0 means no live binding exists for the address.
		/// </summary>
		public int HasChannelBindingAddress(TransportAddress remoteAddress)
		{
			foreach (var chan in _Channels)
			{
				if ((chan.Address.Equals(remoteAddress)) && (!chan.IsExpired))
				{
					return chan.ChannelNumber;
				}
			}
			return 0;
		}

		/// <summary>
		/// Stops and drops the expiry timer. A later Refresh finds no timer and starts a new one.
		/// </summary>
		public virtual void Close()
		{
			if (_ExpirationTimer != null)
			{
				_ExpirationTimer.Stop();
				_ExpirationTimer = null;
			}
		}
	}
}
