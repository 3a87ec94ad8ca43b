using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	/// <summary>
	/// A RTP media component of a session description.
	/// </summary>
	[ComVisible(true)]
	public class Media : Sdp.Media
	{
		/// <summary>
		/// Represents the value of a encrypted feedback transport protocol for this media type.
		/// </summary>
		public static string RtpSavpfTransportProtocol
		{
			get
			{
				return "RTP/SAVPF";
			}
		}

		/// <summary>
		/// Represents the value of a transport protocol for this media type.
		/// </summary>
		public static string RtpAvpfTransportProtocol
		{
			get
			{
				return "RTP/AVPF";
			}
		}

		/// <summary>
		/// Represents the value of a encrypted transport protocol for this media type.
		/// </summary>
		public static string RtpSavpTransportProtocol
		{
			get
			{
				return "RTP/SAVP";
			}
		}

		/// <summary>
		/// Represents the value of a transport protocol for this media type.
		/// </summary>
		public static string RtpAvpTransportProtocol
		{
			get
			{
				return "RTP/AVP";
			}
		}

		/// <summary>
		/// Represents the value of a encrypted feedback transport protocol using TLS for this media type.
		/// </summary>
		public static string UdpTlsRtpSavpfTransportProtocol
		{
			get
			{
				return "UDP/TLS/RTP/SAVPF";
			}
		}

		/// <summary>
		/// Represents the value of a encrypted transport protocol using TLS for this media type.
		/// </summary>
		public static string UdpTlsRtpSavpTransportProtocol
		{
			get
			{
				return "UDP/TLS/RTP/SAVP";
			}
		}

		/// <summary>
		/// Returns whether or not the supplied RTP transport protocol supports encryption.
		/// </summary>
		/// <param name="protocol">The RTP transport protocol.</param>
		/// <returns>Whether or not the supplied transport protocol supports encryption.</returns>
		public static bool SupportsEncryption(string protocol)
		{
			// The two profiles without "S" are left out because they are unencrypted. All four
			// checks are exact and case-sensitive.
			if (protocol == UdpTlsRtpSavpTransportProtocol ||
				protocol == UdpTlsRtpSavpfTransportProtocol ||
				protocol == RtpSavpTransportProtocol ||
				protocol == RtpSavpfTransportProtocol)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Returns whether or not the supplied RTP transport protocol supports feedback.
		/// </summary>
		/// <param name="protocol">The RTP transport protocol.</param>
		/// <returns>Whether or not the supplied transport protocol supports feedback.</returns>
		public static bool SupportsRtcpBasedFeedback(string protocol)
		{
			// Only the profiles ending in F count as feedback-capable. "UDP/TLS/RTP/SAVP" is
			// encrypted but has no feedback.
			if (protocol == RtpSavpfTransportProtocol ||
				protocol == RtpAvpfTransportProtocol ||
				protocol == UdpTlsRtpSavpfTransportProtocol)
			{
				return true;
			}
			return false;
		}

		/// <summary>
		/// Generates an RTP profile.
		/// </summary>
		/// <param name="type">The type of stream; supports only Audio and Video.</param>
		/// <param name="useEncryption">Whether or not encryption should be used.</param>
		/// <param name="rtcpFeedbackSupported">Whether or not feedback should be used.</param>
		/// <param name="useDtls">Whether or not DTLS should be used; requires encryption.</param>
		public static string GenerateRtpProfile(StreamType type, bool rtcpFeedbackSupported, bool useDtls, bool useEncryption)
		{
			// DTLS without encryption is rejected before the stream type is checked, so that error
			// is the one reported when both problems are present.
			if (!useEncryption && useDtls)
			{
				throw new Exception("Cannot generate RTP Profile for the case when DTLS support is required but encryption is not used. Likely, useEncryption must be set.");
			}

			if (type != StreamType.Video && type != StreamType.Audio)
			{
				throw new Exception(String.Format("Cannot generate RTP Profile streams of type other than Audio or Video. {0} type supplied.", type.ToString()));
			}

			// Encryption and DTLS together choose between three profile families, and the feedback
			// flag adds the trailing F. For example, encryption and DTLS with feedback give
			// "UDP/TLS/RTP/SAVPF".
			if (useEncryption)
			{
				if (useDtls)
				{
					return rtcpFeedbackSupported ? UdpTlsRtpSavpfTransportProtocol : UdpTlsRtpSavpTransportProtocol;
				}
				else
				{
					return rtcpFeedbackSupported ? RtpSavpfTransportProtocol : RtpSavpTransportProtocol;
				}
			}
			else
			{
				return rtcpFeedbackSupported ? RtpAvpfTransportProtocol : RtpAvpTransportProtocol;
			}
		}

		/// <summary>
		/// Creates a new RTP media component of a session description.
		/// </summary>
		/// <param name="mediaType">The media type.</param>
		/// <param name="transportPort">The transport port.</param>
		/// <param name="transportProtocol">The transport protocol.</param>
		/// <param name="rtpPayloadTypeNumbers">The payload types.</param>
		public Media(string mediaType, int transportPort, string transportProtocol, int[] rtpPayloadTypeNumbers)
			: base(mediaType, transportPort, transportProtocol)
		{
			if (rtpPayloadTypeNumbers == null)
			{
				throw new Exception("rtpPayloadTypeNumbers cannot be null.");
			}

			// Payload types are written in the order given and joined with single spaces; for {
			// 111, 0 } the description is "111 0". An empty array gives an empty description.
			var rtpPayloadTypes = new string[rtpPayloadTypeNumbers.Length];
			for (int ind = 0; ind < rtpPayloadTypeNumbers.Length; ind++)
			{
				rtpPayloadTypes[ind] = rtpPayloadTypeNumbers[ind].ToString();
			}

			FormatDescription = String.Join(" ", rtpPayloadTypes);
		}

		/// <summary>
		/// Gets the payload types within a given RTP media description.
		/// </summary>
		/// <param name="formatDescription">The media format description.</param>
		/// <returns>An array of payload type as integers.</returns>
		public static int[] GetPayloadTypes(string formatDescription)
		{
			// Null or empty text gives an empty array. The text is trimmed first, but inner spaces
			// are not collapsed, so a doubled space gives an empty token for ParseIntegerValue.
			if (formatDescription != null && formatDescription.Length > 0)
			{
				var parts = formatDescription.Trim().Split(' ');
				var result = new int[parts.Length];

				for (int ind = 0; ind < parts.Length; ind++)
				{
					result[ind] = ParseAssistant.ParseIntegerValue(parts[ind]);
				}

				return result;
			}

			return new int[] { };
		}

		/// <summary>
		/// Gets a well-known payload name by payload type.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <returns>The payload name.</returns>
		public static string GetWellKnownPayloadName(int payloadType)
		{
			//Only updates as of: https://tools.ietf.org/html/draft-ietf-avtcore-rtp-multi-stream-optimisation-10
			switch (payloadType)
			{
				//PCMU/8000
				case 0:
					return "PCMU";
				//GSM/8000
				case 3:
					return "GSM";
				//G723/8000
				case 4:
					return "G723";
				//DVI4/8000
				case 5:
					return "DVI4";
				//DVI4/16000
				case 6:
					return "DVI4";
				//LPC/8000
				case 7:
					return "LPC";
				//PCMA/8000
				case 8:
					return "PCMA";
				//G722/8000
				case 9:
					return "G722";
				//L16/44100/2
				case 10:
					return "L16";
				//L16/44100
				case 11:
					return "L16";
				//QCELP/8000
				case 12:
					return "QCELP";
				//CN/8000
				case 13:
					return "CN";
				//MPA/90000
				case 14:
					return "MPA";
				//G728/8000
				case 15:
					return "G728";
				//DVI4/11025
				case 16:
					return "DVI4";
				//DVI4/22050
				case 17:
					return "DVI4";
				//G729/8000
				case 18:
					return "G729";
				//CelB/90000
				case 25:
					return "CelB";
				//JPEG/90000
				case 26:
					return "JPEG";
				//nv/90000
				case 28:
					return "nv";
				//H261/90000
				case 31:
					return "H261";
				//MPV/90000
				case 32:
					return "MPV";
				//MP2T/90000
				case 33:
					return "MP2T";
				//H263/90000
				case 34:
					return "H263";
			}
			// Payload types not listed, including all dynamic ones, return null.
			return null;
		}

		/// <summary>
		/// Gets a well-known payload clock rate by payload type.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <returns>The payload clock rate.</returns>
		public static int GetWellKnownPayloadClockRate(int payloadType)
		{
			//Only updates as of: https://tools.ietf.org/html/draft-ietf-avtcore-rtp-multi-stream-optimisation-10
			switch (payloadType)
			{
				//PCMU/8000
				case 0:
					return 8000;
				//GSM/8000
				case 3:
					return 8000;
				//G723/8000
				case 4:
					return 8000;
				//DVI4/8000
				case 5:
					return 8000;
				//DVI4/16000
				case 6:
					return 16000;
				//LPC/8000
				case 7:
					return 8000;
				//PCMA/8000
				case 8:
					return 8000;
				//G722/8000
				case 9:
					return 8000;
				//L16/44100/2
				case 10:
					return 44100;
				//L16/44100
				case 11:
					return 44100;
				//QCELP/8000
				case 12:
					return 8000;
				//CN/8000
				case 13:
					return 8000;
				//MPA/90000
				case 14:
					return 90000;
				//G728/8000
				case 15:
					return 8000;
				//DVI4/11025
				case 16:
					return 11025;
				//DVI4/22050
				case 17:
					return 22050;
				//G729/8000
				case 18:
					return 8000;
				//CelB/90000
				case 25:
					return 90000;
				//JPEG/90000
				case 26:
					return 90000;
				//nv/90000
				case 28:
					return 90000;
				//H261/90000
				case 31:
					return 90000;
				//MPV/90000
				case 32:
					return 90000;
				//MP2T/90000
				case 33:
					return 90000;
				//H263/90000
				case 34:
					return 90000;
			}
			// The value -1 marks an unknown payload type; callers must check it before using the
			// result as a rate.
			return -1;
		}
	}
}
