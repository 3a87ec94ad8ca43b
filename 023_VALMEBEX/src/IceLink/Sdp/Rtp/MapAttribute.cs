using System;
using System.Text;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	/// <summary>
	/// A RTP map attribute.
	/// </summary>
	[ComVisible(true)]
	public class MapAttribute : Attribute
	{
		/// <summary>
		/// This shared table of static payload types is filled once by the static constructor. It
		/// is keyed by the payload type as decimal text.
		/// </summary>
		private static ManagedConcurrentDictionary<string, MapAttribute> _IanaMapAttributes;
		static MapAttribute()
		{
			//Many format names are covered by: https://tools.ietf.org/html/draft-ietf-avtcore-rtp-multi-stream-optimisation-10

			_IanaMapAttributes = new ManagedConcurrentDictionary<string, MapAttribute>();

			//PCMU/8000
			_IanaMapAttributes.AddOrUpdate("0", new MapAttribute(0, "PCMU", 8000));

			//GSM/8000
			_IanaMapAttributes.AddOrUpdate("3", new MapAttribute(3, "GSM", 8000));

			//G723/8000
			_IanaMapAttributes.AddOrUpdate("4", new MapAttribute(4, "G723", 8000));

			//DVI4/8000
			_IanaMapAttributes.AddOrUpdate("5", new MapAttribute(5, "DVI4", 8000));

			//DVI4/16000
			_IanaMapAttributes.AddOrUpdate("6", new MapAttribute(6, "DVI4", 16000));

			//LPC/8000
			_IanaMapAttributes.AddOrUpdate("7", new MapAttribute(7, "LPC", 8000));

			//PCMA/8000
			_IanaMapAttributes.AddOrUpdate("8", new MapAttribute(8, "PCMA", 8000));

			//G722/8000
			_IanaMapAttributes.AddOrUpdate("9", new MapAttribute(9, "G722", 8000));

			//L16/44100/2
			_IanaMapAttributes.AddOrUpdate("10", new MapAttribute(10, "L16", 44100, "2"));

			//L16/44100
			_IanaMapAttributes.AddOrUpdate("11", new MapAttribute(11, "L16", 44100));

			//QCELP/8000
			_IanaMapAttributes.AddOrUpdate("12", new MapAttribute(12, "QCELP", 8000));

			//CN/8000
			_IanaMapAttributes.AddOrUpdate("13", new MapAttribute(13, "CN", 8000));

			//MPA/90000
			_IanaMapAttributes.AddOrUpdate("14", new MapAttribute(14, "MPA", 90000));

			//G728/8000
			_IanaMapAttributes.AddOrUpdate("15", new MapAttribute(15, "G728", 8000));

			//DVI4/11025
			_IanaMapAttributes.AddOrUpdate("16", new MapAttribute(16, "DVI4", 11025));

			//DVI4/22050
			_IanaMapAttributes.AddOrUpdate("17", new MapAttribute(17, "DVI4", 22050));

			//G729/8000
			_IanaMapAttributes.AddOrUpdate("18", new MapAttribute(18, "G729", 8000));

			//CelB/90000
			_IanaMapAttributes.AddOrUpdate("25", new MapAttribute(25, "CelB", 90000));

			//JPEG/90000
			_IanaMapAttributes.AddOrUpdate("26", new MapAttribute(26, "JPEG", 90000));

			//nv/90000
			_IanaMapAttributes.AddOrUpdate("28", new MapAttribute(28, "nv", 90000));

			//H261/90000
			_IanaMapAttributes.AddOrUpdate("31", new MapAttribute(31, "H261", 90000));

			//MPV/90000
			_IanaMapAttributes.AddOrUpdate("32", new MapAttribute(32, "MPV", 90000));

			//MP2T/90000
			_IanaMapAttributes.AddOrUpdate("33", new MapAttribute(33, "MP2T", 90000));

			//H263/90000
			_IanaMapAttributes.AddOrUpdate("34", new MapAttribute(34, "H263", 90000));
		}

		/// <summary>
		/// Gets an IANA-recommended map attribute based on its payload type.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <returns>The IANA-recommended map attribute or null it it was not found.</returns>
		public static MapAttribute GetIanaMapAttribute(int payloadType)
		{
			// Callers share the instances stored in the table. PayloadType and the feedback list
			// can be changed on them, and those changes would be seen by every later lookup.
			MapAttribute att = null;

			_IanaMapAttributes.TryGetValue(payloadType.ToString(), out att);

			return att;
		}

		/// <summary>
		/// Gets the first related RTCP feedback attribute based on its type.
		/// </summary>
		/// <param name="type">The feedback attribute type.</param>
		/// <param name="subType">The feedback attribute subtype.</param>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedRtcpFeedbackAttribute(string type, string subType)
		{
			// The search uses a snapshot array, and the order of matches follows the dictionary,
			// so "first" means the first in that enumeration.
			foreach (var attribute in RelatedRtcpFeedbackAttributes)
			{
				if (attribute != null)
				{
					// Comparison is exact, so a null subtype matches only attributes whose subtype
					// is null. An attribute stored with an empty subtype will not match here, even
					// though the collection keys treat null and empty alike.
					if (attribute.Type == type && attribute.SubType == subType)
					{
						return attribute;
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Gets the first related RTCP feedback attribute based on its type and payload type.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <param name="type">The feedback attribute type.</param>
		/// <param name="subType">The feedback attribute subtype.</param>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedRtcpFeedbackAttribute(int payloadType, string type, string subType)
		{
			foreach (var attribute in RelatedRtcpFeedbackAttributes)
			{
				if (attribute != null)
				{
					// Unlike the overload above, this one also requires the payload type to match.
					if (attribute.Type == type && attribute.SubType == subType && attribute.PayloadType == payloadType)
					{
						return attribute;
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Gets the first related NACK feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedNackFeedbackAttribute()
		{
			// Passing null finds only a plain nack, not nack pli or any other subtype.
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Nack, null);
		}

		/// <summary>
		/// Gets the first related NACK PLI feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedNackPliFeedbackAttribute()
		{
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Nack, FeedbackAttributeSubType.Pli);
		}

		/// <summary>
		/// Gets the first related NACK SLI feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedNackSliFeedbackAttribute()
		{
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Nack, FeedbackAttributeSubType.Sli);
		}

		/// <summary>
		/// Gets the first related NACK RPSI feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedNackRpsiFeedbackAttribute()
		{
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Nack, FeedbackAttributeSubType.Rpsi);
		}

		/// <summary>
		/// Gets the first related CCM FIR feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedCcmFirFeedbackAttribute()
		{
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Ccm, FeedbackAttributeSubType.Fir);
		}

		/// <summary>
		/// Gets the first related CCM LRR feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedCcmLrrFeedbackAttribute()
		{
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Ccm, FeedbackAttributeSubType.Lrr);
		}

		/// <summary>
		/// Gets the first related REMB feedback attribute by calling <see cref="MapAttribute.GetRelatedRtcpFeedbackAttribute"/>.
		/// </summary>
		/// <returns>The related RTCP feedback attribute or null it it was not found.</returns>
		public FeedbackAttribute GetRelatedRembFeedbackAttribute()
		{
			// REMB is looked up with no subtype, in the same way as a plain nack.
			return GetRelatedRtcpFeedbackAttribute(FeedbackAttributeType.Remb, null);
		}

		/// <summary>
		/// Gets the related RTCP feedback attributes.
		/// </summary>
		public FeedbackAttribute[] RelatedRtcpFeedbackAttributes
		{
			get
			{
				return _RelatedRtcpFeedbackAttributes.ToArray();
			}
		}
		private FeedbackAttributeCollection _RelatedRtcpFeedbackAttributes = new FeedbackAttributeCollection();

		/// <summary>
		/// Resets the related RTCP feedback attributes.
		/// </summary>
		/// <param name="attributes">The feedback attributes to set.</param>
		public void ResetRtcpFeedbackAttributes(FeedbackAttribute[] attributes)
		{
			// The list is cleared first, so a null array throws after the existing attributes are
			// already gone.
			_RelatedRtcpFeedbackAttributes.Clear();

			// Duplicate keys in the input are dropped silently, keeping the earliest one.
			foreach (var att in attributes)
			{
				_RelatedRtcpFeedbackAttributes.AddAttribute(att);
			}
		}

		/// <summary>
		/// Adds a related RTCP feedback attribute.
		/// </summary>
		/// <param name="attribute">The attribute to add.</param>
		public void AddRelatedRtcpFeedbackAttribute(FeedbackAttribute attribute)
		{
			// The false returned for a duplicate is discarded here, so callers cannot tell that
			// nothing was added.
			_RelatedRtcpFeedbackAttributes.AddAttribute(attribute);
		}

		/// <summary>
		/// Removes a related RTCP feedback attribute.
		/// </summary>
		/// <param name="attribute">The attribute to remove.</param>
		public bool RemoveRelatedRtcpFeedbackAttribute(FeedbackAttribute attribute)
		{
			return _RelatedRtcpFeedbackAttributes.Remove(attribute);
		}

		/// <summary>
		/// Gets or sets the related format parameters attribute.
		/// </summary>
		public FormatParametersAttribute RelatedFormatParametersAttribute
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the payload type.
		/// </summary>
		public int PayloadType
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the format name.
		/// </summary>
		public string FormatName
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets or sets the clock rate.
		/// </summary>
		public int ClockRate
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets or sets the format parameters.
		/// </summary>
		public string FormatParameters
		{
			get;
			private set;
		}

		private MapAttribute()
		{
			AttributeType = AttributeType.RtpMapAttribute;
			// Marked IdenticalPerPT: rtpmap lines are matched per payload type.
			MultiplexingCategory = AttributeCategory.IdenticalPerPT;
		}

		/// <summary>
		/// Creates a new RTP map attribute.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <param name="formatName">The format name.</param>
		/// <param name="clockRate">The clock rate.</param>
		public MapAttribute(int payloadType, string formatName, int clockRate)
			: this(payloadType, formatName, clockRate, null)
		{
		}

		/// <summary>
		/// Creates a new RTP map attribute.
		/// </summary>
		/// <param name="payloadType">The payload type.</param>
		/// <param name="formatName">The format name.</param>
		/// <param name="clockRate">The clock rate.</param>
		/// <param name="formatParameters">The format parameters.</param>
		public MapAttribute(int payloadType, string formatName, int clockRate, string formatParameters)
			: this()
		{
			// Only the format name is required; format parameters can be null and are then left
			// out when rendering.
			if (formatName == null)
			{
				throw new Exception("formatName cannot be null.");
			}
			PayloadType = payloadType;
			FormatName = formatName;
			ClockRate = clockRate;
			FormatParameters = formatParameters;
		}

		/// <summary>
		/// Creates a RTP map attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The RTP map attribute.</returns>
		public static MapAttribute FromAttributeValue(string value)
		{
			int spaceIndex = value.IndexOf(" ");
			// The payload type is the text before the first space; if there is no space,
			// Substring(0, -1) throws.
			int payloadType = ParseAssistant.ParseIntegerValue(value.Substring(0, spaceIndex));

			value = value.Substring(spaceIndex + 1);
			int slashIndex = value.IndexOf("/");
			// A slash is required after the format name. For "96 VP8/90000", the name is "VP8".
			string formatName = value.Substring(0, slashIndex);

			value = value.Substring(slashIndex + 1);
			slashIndex = value.IndexOf("/");
			int clockRate = 0;
			string formatParameters = null;
			// Anything after a second slash is kept as the format parameters. For "111
			// opus/48000/2", the clock rate is 48000 and the parameters are "2".
			if (slashIndex == -1)
			{
				clockRate = ParseAssistant.ParseIntegerValue(value);
			}
			else
			{
				clockRate = ParseAssistant.ParseIntegerValue(value.Substring(0, slashIndex));
				formatParameters = value.Substring(slashIndex + 1);
			}

			// The object initializer skips the null check on the format name, but Substring never
			// returns null, so the name is still set.
			return new MapAttribute
			{
				PayloadType = payloadType,
				FormatName = formatName,
				ClockRate = clockRate,
				FormatParameters = formatParameters
			};
		}

		/// <summary>
		/// Returns this RTP map attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append(PayloadType.ToString());
			builder.Append(" ");
			builder.Append(FormatName);
			builder.Append("/");
			builder.Append(ClockRate.ToString());
			// Parameters are written only when not empty, which round-trips the parsed forms
			// "X/rate" and "X/rate/params".
			if (!String.IsNullOrEmpty(FormatParameters))
			{
				builder.Append("/");
				builder.Append(FormatParameters);
			}
			return builder.ToString();
		}
	}
}
