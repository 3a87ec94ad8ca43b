using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Sctp
{
	/// <summary>
	/// An SCTP media component of a session description.
	/// </summary>
	[ComVisible(true)]
	public class Media : Sdp.Media
	{
		/// <summary>
		/// Represents the value of the datachannel association usage for this media type.
		/// </summary>
		public new static string WebRtcDatachannelAssociationUsage
		{
			// The new modifier hides a member of the same name on the base Media class, so which
			// value a call gets depends on the type it is made through.
			get
			{
				return "webrtc-datachannel";
			}
		}

		/// <summary>
		/// Represents the value of a unencrypted transport protocol for this media type.
		/// </summary>
		public static string SctpTransportProtocol
		{
			get
			{
				// Plain SCTP counts as supported but not encrypted, and so does "SCTP/DTLS", which
				// is left out of SupportsEncryption.
				return "SCTP";
			}
		}

		/// <summary>
		/// Represents the value of a DTLS required transport protocol for this media type.
		/// </summary>
		public static string SctpDtlsTransportProtocol
		{
			get
			{
				return "SCTP/DTLS";
			}
		}

		/// <summary>
		/// Represents the value of a DTLS required transport protocol for this media type.
		/// </summary>
		public static string DtlsSctpTransportProtocol
		{
			get
			{
				return "DTLS/SCTP";
			}
		}

		/// <summary>
		/// Represents the value of a UDP-based encrypted transport protocol for this media type.
		/// </summary>
		public static string UdpDtlsSctpTransportProtocol
		{
			get
			{
				return "UDP/DTLS/SCTP";
			}
		}

		/// <summary>
		/// Represents the value of a TCP-based encrypted transport protocol for this media type.
		/// </summary>
		public static string TcpDtlsSctpTransportProtocol
		{
			get
			{
				return "TCP/DTLS/SCTP";
			}
		}

		/// <summary>
		/// Returns whether or not the supplied SCTP transport protocol supports encryption.
		/// </summary>
		/// <param name="protocol">The SCTP transport protocol.</param>
		/// <returns>Whether or not the supplied transport protocol supports encryption.</returns>
		public static bool SupportsEncryption(string protocol)
		{
			// Matching uses ordinal string equality and is case-sensitive, so "dtls/sctp" returns
			// false.
			if (protocol == UdpDtlsSctpTransportProtocol ||
				protocol == DtlsSctpTransportProtocol ||
				protocol == TcpDtlsSctpTransportProtocol)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Returns whether or not the supplied SCTP transport protocol is supported.
		/// </summary>
		/// <param name="protocol">The SCTP transport protocol.</param>
		/// <returns>Whether or not the supplied transport protocol is supported.</returns>
		public static bool IsSupported(string protocol)
		{
			// Any protocol that SupportsEncryption accepts is also in this list.
			if (protocol == SctpTransportProtocol ||
				protocol == SctpDtlsTransportProtocol ||
				protocol == DtlsSctpTransportProtocol ||
				protocol == UdpDtlsSctpTransportProtocol ||
				protocol == TcpDtlsSctpTransportProtocol)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Creates a new SCTP media component of a session description.
		/// </summary>
		/// <param name="mediaType">The media type.</param>
		/// <param name="transportPort">The transport port.</param>
		/// <param name="transportProtocol">The transport protocol.</param>
		/// <param name="associationUsage">The association usage.</param>
		public Media(string mediaType, int transportPort, string transportProtocol, string associationUsage)
			: base(mediaType, transportPort, transportProtocol)
		{
			if (associationUsage == null)
			{
				throw new Exception("associationUsage cannot be null.");
			}
			// For SCTP media the association usage, for example "webrtc-datachannel", fills the
			// format slot where RTP media lists payload types.
			FormatDescription = associationUsage;
		}
	}
}
