namespace VALMEBEX.IceLink.H264
{
	/// <summary>
	/// H264 utility methods.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]  
	public class Utility
	{
		/// <summary>
		/// A list of all supported packetization modes.
		/// </summary>
		public static int[] SupportedPacketizationModes { get; private set; }

		/// <summary>
		/// A list of all supported profile IDCs.
		/// </summary>
		public static int[] SupportedProfileIdcs { get; private set; }

		/// <summary>
		/// Static constructor.
		/// </summary>
		static Utility()
		{
			// Only these modes and the Baseline profile are listed as supported; callers
			// negotiating H.264 settings compare against these arrays.
			SupportedPacketizationModes = new int[] { PacketizationMode.NonInterleaved, PacketizationMode.SingleNal };

			SupportedProfileIdcs = new int[] { ProfileIdc.Baseline };
		}

		/// <summary>
		/// Determines whether this data contains a key frame type
		/// (IDR, SPS, or PPS).
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static bool IsKeyFrame(DataBuffer encodedFrame)
		{
			// A frame counts as a key frame when its first NALU is an IDR, a PPS or an SPS; only
			// the first NALU is checked, so a PPS later in the data is not seen.
			return Utility.IsIdr(encodedFrame) ||
				Utility.IsPps(encodedFrame) ||
				Utility.IsSps(encodedFrame);
		}

		/// <summary>
		/// Determines whether the first NALU in this data is an IDR.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static bool IsIdr(DataBuffer encodedFrame)
		{
			return Utility.IsIdr(encodedFrame, 0);
		}

		/// <summary>
		/// Determines whether the NALU at the given offset is an IDR.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static bool IsIdr(DataBuffer encodedFrame, int offset)
		{
			// The value 5 is the H.264 NAL unit type for an IDR slice; 7 is SPS, 8 is PPS and 9 is
			// an access unit delimiter.
			return Utility.IsNaluType(5, encodedFrame, offset);
		}

		/// <summary>
		/// Determines whether the first NALU in this data is an SPS.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static bool IsSps(DataBuffer encodedFrame)
		{
			return Utility.IsSps(encodedFrame, 0);
		}

		/// <summary>
		/// Determines whether the NALU at the given offset is an SPS.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static bool IsSps(DataBuffer encodedFrame, int offset)
		{
			return Utility.IsNaluType(7, encodedFrame, offset);
		}

		/// <summary>
		/// Determines whether the first NALU in this data is a PPS.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static bool IsPps(DataBuffer encodedFrame)
		{
			return Utility.IsPps(encodedFrame, 0);
		}

		/// <summary>
		/// Determines whether the NALU at the given offset is a PPS.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static bool IsPps(DataBuffer encodedFrame, int offset)
		{
			return Utility.IsNaluType(8, encodedFrame, offset);
		}

		/// <summary>
		/// Determines whether the first NALU in this data is an AUD.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static bool IsAud(DataBuffer encodedFrame)
		{
			return Utility.IsAud(encodedFrame, 0);
		}

		/// <summary>
		/// Determines whether the NALU at the given offset is an AUD.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static bool IsAud(DataBuffer encodedFrame, int offset)
		{
			return Utility.IsNaluType(9, encodedFrame, offset);
		}

		/// <summary>
		/// Determines whether the NALU at the given offset is of the specified type.
		/// </summary>
		/// <param name="naluType"></param>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static bool IsNaluType(int naluType, DataBuffer encodedFrame, int offset)
		{
			// make sure a start code is at the beginning
			int startCodeLength = Utility.GetStartCodeLength(encodedFrame, offset);
			// Without a start code at the offset there is no NALU header to read, so the data is
			// never treated as this type.
			if (startCodeLength <= 0)
			{
				return false;
			}

			// extract out the nalu type
			int foundNaluType = encodedFrame.Read8(offset + startCodeLength) & Nalu.TypeMask;
			return foundNaluType == naluType;
		}

		/// <summary>
		/// Gets the length of the NALU at the given offset.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <param name="offset"></param>
		/// <returns></returns>
		public static int GetNaluLength(DataBuffer encodedFrame, int offset)
		{
			// make sure a start code is at the beginning
			int startCodeLength = Utility.GetStartCodeLength(encodedFrame, offset);
			// Returns -1 rather than zero so callers can tell "no NALU here" apart from an empty
			// one.
			if (startCodeLength <= 0)
			{
				return -1;
			}

			// loop through data until the next start code is found (or length is hit, which means this is the last nalu)
			for (int i = (offset + startCodeLength); i < encodedFrame.Length; i++)
			{
				// is there a start code following this point?
				if (Utility.GetStartCodeLength(encodedFrame, i) > 0)
				{
					// The length includes this NALU's own start code but not the next one's, so
					// offset plus the length lands on the next start code.
					return (i - offset);
				}
			}

			// must be last nalu
			return encodedFrame.Length - offset;
		}

		/// <summary>
		/// Gets the length of the start code at the given offset.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static int GetStartCodeLength(DataBuffer encodedFrame, int offset)
		{
			// Every failure returns -1, so callers only need to test for a positive length.
			if (encodedFrame == null)
			{
				return -1;
			}

			// need at least 4 bytes to find a start code
			if (encodedFrame.Length < offset + 4)
			{
				return -1;
			}

			// check for 3 or 4 length start code
			if (encodedFrame.Read8(offset) != 0 || encodedFrame.Read8(offset + 1) != 0)
			{
				return -1;
			}

			// 3 length start code?
			if (encodedFrame.Read8(offset + 2) == 1)
			{
				// Bytes 00 00 01 form a 3-byte start code.
				return 3;
			}

			// need at least 4 bytes to find a start code
			if (encodedFrame.Length < offset + 5)
			{
				// A 4-byte start code also needs a header byte after it, so five bytes must
				// remain.
				return -1;
			}

			// 4 length start code
			if (encodedFrame.Read8(offset + 2) != 0)
			{
				return -1;
			}
			// Bytes 00 00 00 01 form a 4-byte start code.
			if (encodedFrame.Read8(offset + 3) == 1)
			{
				return 4;
			}

			// no start code found
			return -1;
		}

		/// <summary>
		/// Trim an AUD from the given data if it's there.
		/// </summary>
		/// <param name="encodedFrame"></param>
		/// <returns></returns>
		public static DataBuffer TrimAud(DataBuffer encodedFrame)
		{
			// Only a leading AUD is removed; the data is returned unchanged when the first NALU is
			// anything else.
			if (Utility.IsAud(encodedFrame))
			{
				// trim the aud off
				encodedFrame = encodedFrame.Subset(Utility.GetNaluLength(encodedFrame, 0));
			}
			return encodedFrame;
		}

		/// <summary>
		/// Evaluates the RTP map attribute for the packetization mode.
		/// </summary>
		/// <param name="rtpMapAttribute">The RTP map attribute.</param>
		public static int? GetPacketizationMode(VALMEBEX.IceLink.Sdp.Rtp.MapAttribute rtpMapAttribute)
		{
			// Only H.264 map attributes may be passed; any other format name, or none, throws.
			if ((rtpMapAttribute.FormatName == null) || (rtpMapAttribute.FormatName.Equals(VideoFormat.H264Name, System.StringComparison.InvariantCultureIgnoreCase) == false))
			{
				throw new System.Exception("RTP map attribute must have a format name of H264.");
			}
			return Utility.GetPacketizationMode(rtpMapAttribute.RelatedFormatParametersAttribute);
		}

		/// <summary>
		/// Evaluates the format parameters attribute for the packetization mode.
		/// </summary>
		/// <param name="formatParametersAttribute">The fmtp attribute.</param>
		public static int? GetPacketizationMode(VALMEBEX.IceLink.Sdp.FormatParametersAttribute formatParametersAttribute)
		{
			// When no fmtp is given or it has no packetization-mode, the mode defaults to single
			// NAL.
			int packetizationMode = PacketizationMode.SingleNal;
			if (formatParametersAttribute != null)
			{
				string packetizationModeString = null;
				// Null is returned only when the parameter is present but not a valid integer; a
				// missing parameter keeps the default.
				if ((formatParametersAttribute.TryGetFormatSpecificParameter("packetization-mode", out packetizationModeString)) &&
					(ParseAssistant.TryParseIntegerValue(packetizationModeString, out packetizationMode) == false))
				{
					return null;
				}
			}
			return packetizationMode;
		}

		/// <summary>
		/// Evaluates the RTP map attribute for the profile level id.
		/// </summary>
		/// <param name="rtpMapAttribute">The RTP map attribute.</param>
		public static ProfileLevelId GetProfileLevelId(VALMEBEX.IceLink.Sdp.Rtp.MapAttribute rtpMapAttribute)
		{
			if ((rtpMapAttribute.FormatName == null) || (rtpMapAttribute.FormatName.Equals(VideoFormat.H264Name, System.StringComparison.InvariantCultureIgnoreCase) == false))
			{
				throw new System.Exception("RTP map attribute must have a format name of H264.");
			}
			return Utility.GetProfileLevelId(rtpMapAttribute.RelatedFormatParametersAttribute);
		}

		/// <summary>
		/// Evaluates the format parameters attribute for the profile level id.
		/// </summary>
		/// <param name="formatParametersAttribute">The fmtp attribute.</param>
		public static ProfileLevelId GetProfileLevelId(VALMEBEX.IceLink.Sdp.FormatParametersAttribute formatParametersAttribute)
		{
			// With no fmtp or no profile-level-id the result is Baseline level 1.0.
			ProfileLevelId profileLevelId = ProfileLevelId.BaselineLevel10;
			if (formatParametersAttribute != null)
			{
				string profileLevelIdString = null;
				if (formatParametersAttribute.TryGetFormatSpecificParameter("profile-level-id", out profileLevelIdString))
				{
					profileLevelId = new ProfileLevelId(profileLevelIdString);
				}
			}
			return profileLevelId;
		}
	}
}
