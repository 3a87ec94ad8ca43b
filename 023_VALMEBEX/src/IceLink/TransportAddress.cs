/*
 * Stores an IP address string in normalized form together with a port, with case-insensitive
 * equality on the address. The static helpers classify address strings. Each one first sanitizes
 * and parses its input, and returns false when the text is not a valid IP address.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An IP address type.
	/// </summary>
	[ComVisible(true)]
	public enum AddressType
	{
		None = 0,
		IPv4 = 1,
		IPv6 = 2
	}

	/// <summary>
	/// An IP address and port.
	/// </summary>
	[ComVisible(true)]
	public class TransportAddress
	{
		public string IPAddress { get; private set; }

		public int Port { get; private set; }

		public TransportAddress(string ipAddress, int port)
		{
			// The address is normalized at construction, so for example "[fe80::1%3]" is stored as
			// "fe80::1".
			IPAddress = SanitizeIPAddress(ipAddress);
			Port = port;
		}

		public override bool Equals(object obj)
		{
			var other = obj as TransportAddress;
			// Addresses compare case-insensitively, so IPv6 hex digits in either case count as
			// equal.
			return other != null && other.Port == Port && string.Equals(other.IPAddress, IPAddress, StringComparison.OrdinalIgnoreCase);
		}

		public override int GetHashCode()
		{
			// The address is lower-cased before hashing, so addresses that Equals treats as equal
			// also hash the same.
			return (IPAddress == null ? 0 : IPAddress.ToLowerInvariant().GetHashCode()) ^ Port;
		}

		public override string ToString()
		{
			if (IsIPv6(IPAddress))
			{
				return "[" + IPAddress + "]:" + Port.ToString();
			}
			return IPAddress + ":" + Port.ToString();
		}

		private static System.Net.IPAddress Parse(string ipAddress)
		{
			System.Net.IPAddress address;
			if (ipAddress != null && System.Net.IPAddress.TryParse(ipAddress, out address))
			{
				return address;
			}
			return null;
		}

		/// <summary>
		/// Strips brackets and an IPv6 scope id, and writes the address in its normal form.
		/// </summary>
		public static string SanitizeIPAddress(string ipAddress)
		{
			if (ipAddress == null)
			{
				return null;
			}
			var s = ipAddress.Trim();
			// Brackets are removed only as a pair; a lone "[" stays in the string.
			if (s.StartsWith("[") && s.EndsWith("]"))
			{
				s = s.Substring(1, s.Length - 2);
			}
			// Everything from the first '%' onward, the IPv6 zone, is dropped.
			var percent = s.IndexOf('%');
			if (percent >= 0)
			{
				s = s.Substring(0, percent);
			}
			var address = Parse(s);
			// Text that does not parse, such as a host name, comes back trimmed and stripped
			// rather than null.
			return address == null ? s : address.ToString();
		}

		public static bool IsIPv6(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			return address != null && address.AddressFamily == AddressFamily.InterNetworkV6;
		}

		public static bool IsAny(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			return address != null && (address.Equals(System.Net.IPAddress.Any) || address.Equals(System.Net.IPAddress.IPv6Any));
		}

		public static bool IsLoopback(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			return address != null && System.Net.IPAddress.IsLoopback(address);
		}

		public static bool IsLinkLocal(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			if (address == null)
			{
				return false;
			}
			if (address.AddressFamily == AddressFamily.InterNetworkV6)
			{
				return address.IsIPv6LinkLocal;
			}
			var b = address.GetAddressBytes();
			return b[0] == 169 && b[1] == 254;
		}

		/// <summary>
		/// True for private ranges (RFC 1918, RFC 4193) and for loopback and link-local addresses.
		/// </summary>
		public static bool IsPrivate(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			if (address == null)
			{
				return false;
			}
			// The original string is passed on, and IsLinkLocal sanitizes and parses it again.
			if (System.Net.IPAddress.IsLoopback(address) || IsLinkLocal(ipAddress))
			{
				return true;
			}
			var b = address.GetAddressBytes();
			if (address.AddressFamily == AddressFamily.InterNetworkV6)
			{
				// The mask 0xFE on the first byte matches fc00::/7 unique-local addresses; the
				// deprecated fec0::/10 site-local range is also counted.
				return (b[0] & 0xFE) == 0xFC || address.IsIPv6SiteLocal;
			}
			// This matches 10/8, 172.16/12 (b[1] & 0xF0 == 16 covers 16 to 31) and 192.168/16.
			return b[0] == 10 || (b[0] == 172 && (b[1] & 0xF0) == 16) || (b[0] == 192 && b[1] == 168);
		}

		/// <summary>
		/// True for addresses that are not for unicast use: unspecified, "this network",
		/// multicast and the reserved 240/4 block.
		/// </summary>
		public static bool IsReserved(string ipAddress)
		{
			var address = Parse(SanitizeIPAddress(ipAddress));
			if (address == null)
			{
				return false;
			}
			var b = address.GetAddressBytes();
			if (address.AddressFamily == AddressFamily.InterNetworkV6)
			{
				return IsAny(ipAddress) || address.IsIPv6Multicast;
			}
			// This matches 0/8 and everything from 224 upward, which is multicast 224 to 239 plus
			// 240/4, including 255.255.255.255.
			return b[0] == 0 || b[0] >= 224;
		}

		/// <summary>
		/// True when both addresses are in the same network under the mask.
		/// </summary>
		public static bool CheckMask(string ipAddress1, string ipAddress2, string mask)
		{
			var a = Parse(SanitizeIPAddress(ipAddress1));
			var b = Parse(SanitizeIPAddress(ipAddress2));
			var m = Parse(SanitizeIPAddress(mask));
			if (a == null || b == null || m == null)
			{
				return false;
			}
			var ab = a.GetAddressBytes();
			var bb = b.GetAddressBytes();
			var mb = m.GetAddressBytes();
			// Mixing IPv4 with IPv6, or using a mask of the other family, gives false.
			if (ab.Length != bb.Length || ab.Length != mb.Length)
			{
				return false;
			}
			for (int i = 0; i < ab.Length; i++)
			{
				if ((ab[i] & mb[i]) != (bb[i] & mb[i]))
				{
					return false;
				}
			}
			return true;
		}
	}
}
