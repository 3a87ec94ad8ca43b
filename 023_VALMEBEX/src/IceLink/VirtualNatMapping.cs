/*
 * One NAT mapping: an internal address bound to an external port, the external peers allowed to
 * send in, and an optional expiry timer. What the peer list means depends on the mode passed to
 * each call. FullCone stores nothing and admits everyone. AddressRestrictedCone stores peer IPs
 * with port 0 and matches on IP only. Any other mode stores and matches both IP and port. The
 * timer calls TimeoutCallback, which is the owning NAT's RemoveMapping, after Timeout milliseconds
 * unless KeepAlive restarts it first.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    internal class VirtualNatMapping
    {
        #region Fields

        private List<TransportAddress> _ExternalAddresses = new List<TransportAddress>();
        private object _ExternalAddressesLock = new object();
        /// <summary>
        /// In milliseconds. Zero or less means no timer is created, so the mapping never expires
        /// and KeepAlive reports true.
        /// </summary>
        private Int32 Timeout;
        private TimeoutTimer Timer;
        private Action1<VirtualNatMapping> TimeoutCallback;

        #endregion

        #region Properties

        public Int32 Port
        {
            get;
            set;
        }

        /// <summary>
        /// When true, VirtualNat.GetMapping admits any sender regardless of the peer list.
        /// </summary>
        public Boolean IsForwarding
        {
            get;
            set;
        }
        
        public TransportAddress InternalAddress
        {
            get;
            set;
        }

        public TransportAddress[] ExternalAddresses
        {
            get
            {
                lock (_ExternalAddressesLock)
                {
                    return _ExternalAddresses.ToArray();
                }
            }
        }

        #endregion

        #region Constructors
        
        public VirtualNatMapping(Int32 timeout, Action1<VirtualNatMapping> timeoutCallback)
        {
            Timeout = timeout;
            if (Timeout > 0)
            {
                TimeoutCallback = timeoutCallback;
                // If starting the timer throws, the error is logged and the mapping is still kept.
                Timer = new TimeoutTimer(TimerCallback, null);
                try
                {
                    Timer.Start(Timeout);
                }
                catch (Exception ex)
                {
                    Log.Error("Could not create virtual NAT mapping timer.", ex);
                }
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Restarts expiry only when Timer.Stop returns true, by starting a new timer for another
        /// full Timeout. When Stop returns false the method returns false, so TryReuse refuses the
        /// mapping and AddMapping allocates a new one.
        /// </summary>
        internal bool KeepAlive()
        {
            if (Timeout > 0)
            {
                if (Timer.Stop())
                {
                    Timer = new TimeoutTimer(TimerCallback, null);
                    try
                    {
                        Timer.Start(Timeout);
                    }
                    catch (Exception ex)
                    {
                        Log.Error("Could not start virtual NAT mapping keep-alive timer.", ex);
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
            return true;
        }

        /// <summary>
        /// The state argument is ignored; the callback passes this mapping so its owner can remove
        /// it.
        /// </summary>
        private void TimerCallback(object state)
        {
            if (TimeoutCallback != null)
            {
                TimeoutCallback(this);
            }
        }

        internal bool TryReuse(TransportAddress internalAddress, TransportAddress externalAddress, VirtualNatMode natMode)
        {
            if (!InternalAddress.Equals(internalAddress))
            {
                return false;
            }
            if (natMode == VirtualNatMode.Symmetric && !CheckExternalPermission(externalAddress, natMode))
            {
                return false;
            }
            bool kept = KeepAlive();
            if (kept && natMode != VirtualNatMode.Symmetric)
            {
                AddExternalPermission(externalAddress, natMode);
            }
            return kept;
        }

        /// <summary>
        /// Returns this mapping so calls can be chained. Duplicates aren't checked, so the same
        /// peer can be listed more than once.
        /// </summary>
        internal VirtualNatMapping AddExternalPermission(TransportAddress externalAddress, VirtualNatMode natMode)
        {
            if (natMode == VirtualNatMode.FullCone)
            {

            }
            else if (natMode == VirtualNatMode.AddressRestrictedCone)
            {
                lock (_ExternalAddressesLock)
                {
                    _ExternalAddresses.Add(new TransportAddress(externalAddress.IPAddress, 0));
                }
            }
            else
            {
                lock (_ExternalAddressesLock)
                {
                    _ExternalAddresses.Add(new TransportAddress(externalAddress.IPAddress, externalAddress.Port));
                }
            }
            return this;
        }

        /// <summary>
        /// Removes only the first matching entry. FullCone returns false because it stores no
        /// entries.
        /// </summary>
        internal bool RemoveExternalPermission(TransportAddress externalAddress, VirtualNatMode natMode)
        {
            if (natMode == VirtualNatMode.FullCone)
            {

            }
            else
            {
                lock (_ExternalAddressesLock)
                {
                    for (int x = 0; x < _ExternalAddresses.Count; x++)
                    {
                        var address = _ExternalAddresses[x];
                        if (natMode == VirtualNatMode.AddressRestrictedCone)
                        {
                            if (address.IPAddress == externalAddress.IPAddress)
                            {
                                _ExternalAddresses.RemoveAt(x);
                                return true;
                            }
                        }
                        else
                        {
                            if (address.IPAddress == externalAddress.IPAddress && address.Port == externalAddress.Port)
                            {
                                _ExternalAddresses.RemoveAt(x);
                                return true;
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// A linear scan under the list lock, using the same matching rules as
        /// RemoveExternalPermission.
        /// </summary>
        internal bool CheckExternalPermission(TransportAddress externalAddress, VirtualNatMode natMode)
        {
            if (natMode == VirtualNatMode.FullCone)
            {
                return true;
            }
            else
            {
                lock (_ExternalAddressesLock)
                {
                    for (int x = 0; x < _ExternalAddresses.Count; x++)
                    {
                        var address = _ExternalAddresses[x];
                        if (natMode == VirtualNatMode.AddressRestrictedCone)
                        {
                            if (address.IPAddress == externalAddress.IPAddress)
                            {
                                return true;
                            }
                        }
                        else
                        {
                            if (address.IPAddress == externalAddress.IPAddress && address.Port == externalAddress.Port)
                            {
                                return true;
                            }
                        }
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Formats "internal -&gt; port" and appends the permitted peers in parentheses, joined by
        /// commas, when there are any.
        /// </summary>
        public override string ToString()
        {
            var result = String.Format("{0} -> {1}", InternalAddress.ToString(), Port.ToString());
            var parts = new List<string>();
            var externalAddresses = ExternalAddresses;
            foreach (var externalAddress in externalAddresses)
            {
                parts.Add(externalAddress.ToString());
            }
            if (parts.Count > 0)
            {
                result = String.Format("{0} ({1})", result, String.Join(", ", parts.ToArray()));
            }
            return result;
        }

        #endregion
    }
}
