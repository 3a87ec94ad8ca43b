/*
 * Enumerates the machine's network interfaces and turns each usable unicast address into a
 * LocalAddress record holding the sanitized address, mask, adapter speed and network type.
 * GetLocalAddresses skips receive-only, down, absent and loopback interfaces, then drops loopback,
 * reserved and link-local addresses and any family not in the requested list. GetIPAddresses
 * reduces those records to address strings, can drop private ones, and turns any failure into an
 * empty array. Three static flags remember which platform properties threw
 * PlatformNotSupportedException, so later scans in the same process skip them. The remaining
 * methods are small parsing helpers around IPAddress.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Common local network class.
    /// </summary>
    [ComVisible(true)]
    public class LocalNetwork
    {
        private static ILog _log = Log.GetLogger(typeof(LocalNetwork));

        /// <summary>
        /// These are compared against the raw, unsanitized address text, so they must match what
        /// IPAddress.ToString produces.
        /// </summary>
        private static string IPv4Loopback = "127.0.0.1";
        private static string IPv6Loopback = "::1";

        /// <summary>
        /// Each flag starts true and is cleared the first time its property throws
        /// PlatformNotSupportedException; being static, that choice lasts for the process and is
        /// never reset.
        /// </summary>
        private static bool NetworkInterfaceIsReceiveOnlySupported = true;
        private static bool UnicastIPAddressInformationIPv4MaskSupported = true;
        private static bool NetworkInterfaceSpeedSupported = true;

        /// <summary>
        /// Returns an array of local IP Addresses.
        /// </summary>
        /// <returns>An array of local IP Addresses.</returns>
        public static string[] GetIPAddresses(AddressType[] addressTypes)
        {
            // Passing true keeps private addresses in the result.
            return GetIPAddresses(addressTypes, true);
        }

        /// <summary>
        /// Returns an array of local IP Addresses.
        /// </summary>
        /// <returns>An array of local IP Addresses.</returns>
        public static string[] GetIPAddresses(AddressType[] addressTypes, bool allowPrivate)
        {
            // Any exception from enumeration or filtering yields an empty array, so callers cannot
            // tell a failure from a host with no matching addresses.
            try
            {
                LocalAddress[] localAddresses = GetLocalAddresses(addressTypes);
                List<string> addresses = new List<string>();
                for (int a = 0; a < localAddresses.Length; a++)
                {
                    string address = localAddresses[a].IPAddress;
                    // When allowPrivate is true, IsPrivate is never called and every address
                    // passes.
                    if (allowPrivate || !TransportAddress.IsPrivate(address))
                    {
                        addresses.Add(address);
                    }
                }
                return addresses.ToArray();
            }
            catch (Exception)
            {
                return new string[0];
            }
        }

        /// <summary>
        /// Unlike GetIPAddresses, this method does not catch exceptions, so enumeration failures
        /// reach the caller.
        /// </summary>
        internal static LocalAddress[] GetLocalAddresses(AddressType[] addressTypes)
        {
            List<LocalAddress> localAddresses = new List<LocalAddress>();
            
            foreach (NetworkInterface networkInterface in NetworkInterface.GetAllNetworkInterfaces())
            {
                // This stays false when the property is unsupported or throws, so such interfaces
                // are treated as able to send.
                bool receiveOnly = false;
                if (NetworkInterfaceIsReceiveOnlySupported)
                {
                    try
                    {
                        receiveOnly = networkInterface.IsReceiveOnly;
                    }
                    catch (PlatformNotSupportedException)
                    {
                        _log.Info(".NET on this platform does not support NetworkInterface.IsReceiveOnly. Will not make any further attempts to query this property.");
                        NetworkInterfaceIsReceiveOnlySupported = false;
                    }
                    catch { }
                }

                // Only Down and NotPresent are excluded, so statuses such as Unknown or Dormant
                // still pass this check.
                if (!receiveOnly && 
                    networkInterface.OperationalStatus != OperationalStatus.Down &&
                    networkInterface.OperationalStatus != OperationalStatus.NotPresent &&
                    networkInterface.NetworkInterfaceType != NetworkInterfaceType.Loopback)
                {
                    IPInterfaceProperties ipInterfaceProperties = networkInterface.GetIPProperties();
                    if (ipInterfaceProperties != null)
                    {
                        foreach (UnicastIPAddressInformation unicastIPAddrInfo in ipInterfaceProperties.UnicastAddresses)
                        {
                            // The raw text is kept for the loopback comparison, while the
                            // sanitized form is used for classification and stored in the record.
                            string unsanitizedAddress = unicastIPAddrInfo.Address.ToString();
                            string address = TransportAddress.SanitizeIPAddress(unsanitizedAddress);

                            // A family other than IPv4 or IPv6 converts to 0 and matches only if
                            // addressTypes itself holds 0; a null addressTypes makes Array.IndexOf
                            // throw ArgumentNullException.
                            if (Array.IndexOf(addressTypes, ConvertAddressFamily(unicastIPAddrInfo.Address.AddressFamily)) != -1 &&
                                unsanitizedAddress != IPv4Loopback &&
                                unsanitizedAddress != IPv6Loopback &&
                                !TransportAddress.IsReserved(address) &&
                                !TransportAddress.IsLinkLocal(address))
                            {
                                // The mask stays null when the property is unsupported, throws or
                                // returns null, and LocalAddress receives that null.
                                string mask = null;
                                if (UnicastIPAddressInformationIPv4MaskSupported)
                                {
                                    try
                                    {
                                        mask = unicastIPAddrInfo.IPv4Mask == null ? null : unicastIPAddrInfo.IPv4Mask.ToString();
                                    }
                                    catch (PlatformNotSupportedException)
                                    {
                                        _log.Info(".NET on this platform does not support UnicastIPAddressInformation.IPv4Mask. Will not make any further attempts to query this property.");
                                        UnicastIPAddressInformationIPv4MaskSupported = false;
                                    }
                                    catch { }
                                }

                                // This fallback is kept when Speed cannot be read.
                                long adapterSpeed = 1000000;
                                if (NetworkInterfaceSpeedSupported)
                                {
                                    try
                                    {
                                        adapterSpeed = networkInterface.Speed;
                                    }
                                    catch (PlatformNotSupportedException)
                                    {
                                        _log.Info(".NET on this platform does not support NetworkInterface.Speed. Will not make any further attempts to query this property.");
                                        NetworkInterfaceSpeedSupported = false;
                                    }
                                    catch { }
                                }

                                // Wired covers every interface type except the three listed; for
                                // example, Ethernet and Ppp both map to Wired.
                                NetworkType networkType = NetworkType.Wired;
                                switch (networkInterface.NetworkInterfaceType)
                                {
                                    case NetworkInterfaceType.Unknown:
                                        networkType = NetworkType.Unknown;
                                        break;
                                    case NetworkInterfaceType.Wireless80211:
                                        networkType = NetworkType.Wireless;
                                        break;
                                    case NetworkInterfaceType.Tunnel:
                                        networkType = NetworkType.Vpn;
                                        break;
								}

                                // One record is added per qualifying unicast address, so an
                                // interface with several addresses contributes several entries.
                                localAddresses.Add(new LocalAddress(address, mask, adapterSpeed, networkType));
                            }
                        }
                    }
                }
            }

            return localAddresses.ToArray();
        }

		/// <summary>
		/// Any family other than InterNetwork or InterNetworkV6 yields 0, which is not one of the
		/// named AddressType values used here.
		/// </summary>
		private static AddressType ConvertAddressFamily(AddressFamily addressFamily)
		{
			switch (addressFamily)
			{
				case AddressFamily.InterNetwork:
					return AddressType.IPv4;
				case AddressFamily.InterNetworkV6:
					return AddressType.IPv6;
				default:
					return 0;
			}
		}

        /// <summary>
        /// Returns the address type of the specified IP address.
        /// </summary>
        /// <returns>The address type of the specified IP address..</returns>
        public static AddressType GetAddressType(string ipAddress)
        {
            try
            {
                IPAddress address = null;
                if (!IPAddress.TryParse(ipAddress, out address))
                {
                    return 0;
                }
                switch (address.AddressFamily)
                {
                    case AddressFamily.InterNetwork:
                        return AddressType.IPv4;
                    case AddressFamily.InterNetworkV6:
                        return AddressType.IPv6;
                    default:
                        return 0;
                }
            }
            catch (Exception)
            {
                return 0;
            }
        }

        /// <summary>
        /// Unlike GetAddressType, IPAddress.Parse throws on invalid text; an IPv4 address yields 4
        /// bytes and an IPv6 address 16.
        /// </summary>
        internal static byte[] GetAddressBytes(string ipAddress)
		{
			return IPAddress.Parse(ipAddress).GetAddressBytes();
		}

		/// <summary>
		/// This is the inverse of GetAddressBytes: 4 bytes produce an IPv4 string and 16 bytes an
		/// IPv6 string, and the IPAddress constructor throws for other lengths.
		/// </summary>
		internal static string GetAddress(byte[] addressBytes)
		{
			return new IPAddress(addressBytes).ToString();
		}
    }
}
