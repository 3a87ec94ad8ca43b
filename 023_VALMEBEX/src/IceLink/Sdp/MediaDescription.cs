/*
 * Holds one SDP media section: a required m-line plus an optional title, connection data and key,
 * and ordered lists of bandwidths and media attributes. Parse builds it from text by the first
 * letter of each line, and ToString writes it back in the fixed order i, c, b, k, a. Each
 * attribute added is linked to the others: an rtpmap is tied to the fmtp and rtcp-fb lines of its
 * payload type. PurgeFormat relies on those links to remove related lines, and the format methods
 * rewrite the m-line's format list. Static helpers read the same kinds of values from a
 * session-level AttributeCollection.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// An SDP media description: the "m=" line and the i, c, b, k and a lines under it.
	/// </summary>
	[ComVisible(true)]
	public class MediaDescription
	{
		/// <summary>
		/// List order is output order, so the index given to InsertMediaAttribute decides where a
		/// line appears.
		/// </summary>
		private List<Attribute> _MediaAttributes = new List<Attribute>();
		private List<Bandwidth> _Bandwidths = new List<Bandwidth>();

		public Media Media { get; private set; }

		public string MediaTitle { get; set; }

		public ConnectionData ConnectionData { get; set; }

		public EncryptionKey EncryptionKey { get; set; }

		/// <summary>
		/// Returns a new array on each call; changing it does not change this description.
		/// </summary>
		public Bandwidth[] Bandwidths
		{
			get { return _Bandwidths.ToArray(); }
		}

		public Attribute[] MediaAttributes
		{
			get { return _MediaAttributes.ToArray(); }
		}

		public MediaDescription(Media media)
		{
			if (media == null) { throw new Exception("media cannot be null."); }
			Media = media;
		}

		public void AddBandwidth(Bandwidth bandwidth)
		{
			_Bandwidths.Add(bandwidth);
		}

		public bool RemoveBandwidth(Bandwidth bandwidth)
		{
			return _Bandwidths.Remove(bandwidth);
		}

		public void AddMediaAttribute(Attribute attribute)
		{
			// Checked by the runtime type; a session-only attribute throws and the list stays
			// unchanged.
			if (!Attribute.IsMediaLevel(attribute.GetType()))
			{
				throw new Exception("Attribute is session-only.");
			}
			_MediaAttributes.Add(attribute);
			// Linking runs after every add, so an fmtp or rtcp-fb line is tied to its rtpmap
			// whichever of the two arrives first.
			LinkRelatedAttributes(attribute);
		}

		public void InsertMediaAttribute(Attribute attribute, int index)
		{
			if (!Attribute.IsMediaLevel(attribute.GetType()))
			{
				throw new Exception("Attribute is session-only.");
			}
			_MediaAttributes.Insert(index, attribute);
			LinkRelatedAttributes(attribute);
		}

		// Ties each rtpmap to the fmtp and rtcp-fb lines of its payload type (rtcp-fb "*" to all).
		private void LinkRelatedAttributes(Attribute attribute)
		{
			// Pairs the new attribute with each listed one, the new one included. If the new one
			// is an rtpmap it is the map and the other is the candidate. Otherwise the listed one
			// must be an rtpmap, and the new one is the candidate. Pairing the new rtpmap with
			// itself is skipped.
			foreach (var other in _MediaAttributes)
			{
				var map = (attribute as Rtp.MapAttribute) ?? (other as Rtp.MapAttribute);
				var related = map == attribute ? other : attribute;
				if (map == null || related == map)
				{
					continue;
				}
				var fmtp = related as FormatParametersAttribute;
				// An rtpmap keeps the first fmtp it was tied to; a later fmtp with the same
				// payload type does not replace it.
				if (fmtp != null && fmtp.Format == map.PayloadType && map.RelatedFormatParametersAttribute == null)
				{
					map.RelatedFormatParametersAttribute = fmtp;
				}
				var feedback = related as Rtcp.FeedbackAttribute;
				// A wildcard rtcp-fb goes to every rtpmap present. With rtpmaps 96 and 97 listed,
				// adding "rtcp-fb:* nack" ties it to both.
				if (feedback != null && (feedback.PayloadType == map.PayloadType || feedback.PayloadType == Rtcp.FeedbackAttribute.WildcardPayloadType))
				{
					map.AddRelatedRtcpFeedbackAttribute(feedback);
				}
			}
		}

		public bool RemoveMediaAttribute(Attribute attribute)
		{
			return _MediaAttributes.Remove(attribute);
		}

		/// <summary>
		/// Keeps list order, and "is T" also matches subclasses of T.
		/// </summary>
		private T[] GetAttributes<T>() where T : Attribute
		{
			var result = new List<T>();
			foreach (var attribute in _MediaAttributes)
			{
				if (attribute is T)
				{
					result.Add((T)attribute);
				}
			}
			return result.ToArray();
		}

		private T GetAttribute<T>() where T : Attribute
		{
			var attributes = GetAttributes<T>();
			return attributes.Length == 0 ? null : attributes[0];
		}

		public Rtp.MapAttribute[] GetRtpMapAttributes() { return GetAttributes<Rtp.MapAttribute>(); }

		/// <summary>
		/// Finds the rtpmap of a format; index is its position among the media attributes.
		/// </summary>
		public Rtp.MapAttribute GetRtpMapAttribute(string formatName, int clockRate, string formatParameters, out int index)
		{
			// Name is compared ignoring case and clock rate exactly. Null and empty parameters
			// count as equal, and other parameters must match exactly. For example, ("VP8", 90000,
			// null) finds an rtpmap "vp8/90000" that has no parameters. On no match, index is -1.
			for (index = 0; index < _MediaAttributes.Count; index++)
			{
				var map = _MediaAttributes[index] as Rtp.MapAttribute;
				if (map != null && string.Equals(map.FormatName, formatName, StringComparison.OrdinalIgnoreCase) && map.ClockRate == clockRate &&
					(string.IsNullOrEmpty(formatParameters) ? string.IsNullOrEmpty(map.FormatParameters) : formatParameters == map.FormatParameters))
				{
					return map;
				}
			}
			index = -1;
			return null;
		}

		public FormatParametersAttribute GetFormatParametersAttribute(int payloadType)
		{
			// Returns the first fmtp in list order whose Format equals the payload type.
			foreach (var fmtp in GetAttributes<FormatParametersAttribute>())
			{
				if (fmtp.Format == payloadType)
				{
					return fmtp;
				}
			}
			return null;
		}

		/// <summary>
		/// Adds "a=rtcp-fb:pt nack pli" after the rtpmap of the format, when it is not there yet.
		/// </summary>
		public void InsertNackPliAttribute(MediaFormat<VideoFormat> format)
		{
			int index;
			var map = GetRtpMapAttribute(format.Name, format.ClockRate, format.Parameters, out index);
			// A format with no rtpmap gets no feedback line.
			if (map == null)
			{
				return;
			}
			foreach (var feedback in GetAttributes<Rtcp.FeedbackAttribute>())
			{
				// Duplicates are found by comparing text with a freshly built nack pli line. A
				// wildcard "rtcp-fb:* nack pli" does not count, because its payload type differs.
				if (feedback.PayloadType == map.PayloadType && feedback.ToString() == Rtcp.FeedbackAttribute.NackPliAttribute(map.PayloadType).ToString())
				{
					return;
				}
			}
			// index + 1 puts the line right after the rtpmap, and going through
			// InsertMediaAttribute also links it to that rtpmap.
			InsertMediaAttribute(Rtcp.FeedbackAttribute.NackPliAttribute(map.PayloadType), index + 1);
		}

		public Rtp.SsrcAttribute[] GetSsrcAttributes() { return GetAttributes<Rtp.SsrcAttribute>(); }

		/// <summary>
		/// The ssrc attributes with the given attribute name (e.g. "cname").
		/// </summary>
		public Rtp.SsrcAttribute[] GetSsrcAttributes(string name)
		{
			var result = new List<Rtp.SsrcAttribute>();
			foreach (var attribute in GetSsrcAttributes())
			{
				// The name match is ordinal and case-sensitive.
				if (attribute.Name == name)
				{
					result.Add(attribute);
				}
			}
			return result.ToArray();
		}

		public Rtp.RidAttribute[] GetRidAttributes() { return GetAttributes<Rtp.RidAttribute>(); }

		/// <summary>
		/// The rid attributes with the given direction ("send" or "recv").
		/// </summary>
		public Rtp.RidAttribute[] GetRidAttributes(string direction)
		{
			var result = new List<Rtp.RidAttribute>();
			foreach (var attribute in GetRidAttributes())
			{
				// The direction match is ordinal and case-sensitive.
				if (attribute.Direction == direction)
				{
					result.Add(attribute);
				}
			}
			return result.ToArray();
		}

		/// <summary>
		/// Removes every payload type of a format: its rtpmap, fmtp and rtcp-fb lines and its
		/// entry in the m-line format list.
		/// </summary>
		public void PurgeFormat(string formatName)
		{
			// Loops over an array snapshot, so removing from _MediaAttributes inside the loop does
			// not disturb the enumeration.
			foreach (var map in GetRtpMapAttributes())
			{
				if (!string.Equals(map.FormatName, formatName, StringComparison.OrdinalIgnoreCase))
				{
					continue;
				}
				_MediaAttributes.Remove(map);
				if (map.RelatedFormatParametersAttribute != null)
				{
					_MediaAttributes.Remove(map.RelatedFormatParametersAttribute);
				}
				// Only feedback for this exact payload type goes; wildcard lines stay because
				// other rtpmaps are still tied to them.
				foreach (var feedback in map.RelatedRtcpFeedbackAttributes)
				{
					if (feedback.PayloadType == map.PayloadType)
					{
						_MediaAttributes.Remove(feedback);
					}
				}
				// The list is re-split on each pass, so a format spread over several payload types
				// loses each in turn. With m-line formats "96 97 98" and VP8 on 96 and 98, purging
				// VP8 leaves "97".
				var formats = new List<string>(SplitFormats());
				formats.Remove(map.PayloadType.ToString());
				Media.FormatDescription = string.Join(" ", formats.ToArray());
			}
		}

		/// <summary>
		/// Moves the payload types of the named formats to the front of the m-line format list,
		/// in the order given; the others keep their order behind them.
		/// </summary>
		public void OrderFormats(string[] formatNames)
		{
			// Remove returns false for a payload type that is not in the m-line, so such rtpmaps
			// add nothing and no type is moved twice. With "96 97 98", VP8 on 96 and H264 on 97,
			// ordering {"H264", "VP8"} gives "97 96 98".
			var remaining = new List<string>(SplitFormats());
			var ordered = new List<string>();
			var maps = GetRtpMapAttributes();
			foreach (var formatName in formatNames)
			{
				foreach (var map in maps)
				{
					var payloadType = map.PayloadType.ToString();
					if (string.Equals(map.FormatName, formatName, StringComparison.OrdinalIgnoreCase) && remaining.Remove(payloadType))
					{
						ordered.Add(payloadType);
					}
				}
			}
			ordered.AddRange(remaining);
			Media.FormatDescription = string.Join(" ", ordered.ToArray());
		}

		private string[] SplitFormats()
		{
			var formatDescription = Media.FormatDescription;
			// Splits on spaces and drops empty entries; a null or empty format list gives no
			// formats.
			return string.IsNullOrEmpty(formatDescription) ? new string[0] : formatDescription.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
		}

		public bool IsAudio { get { return Media.MediaType == MediaType.Audio; } }

		public bool IsVideo { get { return Media.MediaType == MediaType.Video; } }

		public bool IsApplication { get { return Media.MediaType == MediaType.Application; } }

		public bool IsMessage { get { return Media.MediaType == MediaType.Message; } }

		public bool IsText { get { return Media.MediaType == MediaType.Text; } }

		public Rtp.SimulcastAttribute GetSimulcastAttribute() { return GetAttribute<Rtp.SimulcastAttribute>(); }

		public Ice.CandidateAttribute[] GetCandidateAttributes() { return GetAttributes<Ice.CandidateAttribute>(); }

		public Attribute[] GetIceOptionAttributes() { return GetAttributes<Ice.OptionsAttribute>(); }

		public Attribute[] GetRtpExtMapAttributes() { return GetAttributes<Rtp.ExtMapAttribute>(); }

		public MediaStreamIdAttribute GetMediaStreamIdentifierAttribute() { return GetAttribute<MediaStreamIdAttribute>(); }

		/// <summary>
		/// Gets the SSRCs of the first ssrc-group with the given semantics, or null.
		/// </summary>
		public long[] GetSsrcGroupSsrcs(string semantics)
		{
			foreach (var group in GetAttributes<Rtp.SsrcGroupAttribute>())
			{
				if (group.Semantics == semantics)
				{
					return group.SynchronizationSources;
				}
			}
			return null;
		}

		public CryptoAttribute[] CryptoAttributes { get { return GetAttributes<CryptoAttribute>(); } }

		public Ice.FingerprintAttribute FingerprintAttribute { get { return GetAttribute<Ice.FingerprintAttribute>(); } }

		public Ice.UfragAttribute IceUfragAttribute { get { return GetAttribute<Ice.UfragAttribute>(); } }

		public Ice.PasswordAttribute IcePasswordAttribute { get { return GetAttribute<Ice.PasswordAttribute>(); } }

		public SetupAttribute SetupAttribute { get { return GetAttribute<SetupAttribute>(); } }

		public Rtcp.Attribute RtcpAttribute { get { return GetAttribute<Rtcp.Attribute>(); } }

		public Sctp.PortAttribute SctpPortAttribute { get { return GetAttribute<Sctp.PortAttribute>(); } }

		public Sctp.MaxMessageSizeAttribute SctpMaxMessageSizeAttribute { get { return GetAttribute<Sctp.MaxMessageSizeAttribute>(); } }

		public Sctp.MapAttribute SctpMapAttribute { get { return GetAttribute<Sctp.MapAttribute>(); } }

		public bool BundleOnly { get { return GetAttribute<BundleOnlyAttribute>() != null; } }

		public bool RtcpMultiplexingSupported { get { return GetAttribute<Rtcp.MuxAttribute>() != null; } }

		/// <summary>
		/// The direction from the media-level attribute; SendReceive when there is none.
		/// </summary>
		public StreamDirection StreamDirection
		{
			get
			{
				var direction = GetAttribute<DirectionAttribute>();
				// Only the first direction attribute counts.
				return direction == null ? StreamDirection.SendReceive : direction.StreamDirection;
			}
		}

		#region Session-level helpers

		private static Attribute[] Get(AttributeCollection collection, AttributeType type)
		{
			Attribute[] attributes;
			collection.TryGetAttributes(type, out attributes);
			return attributes;
		}

		private static Attribute GetFirst(AttributeCollection collection, AttributeType type)
		{
			Attribute attribute;
			collection.TryGetAttribute(type, out attribute);
			return attribute;
		}

		/// <summary>
		/// Reads the same values as the instance properties, but from a session-level collection,
		/// with the same SendReceive default.
		/// </summary>
		internal static StreamDirection GetStreamDirectionFromCollection(AttributeCollection collection)
		{
			var direction = GetFirst(collection, AttributeType.DirectionAttribute) as DirectionAttribute;
			return direction == null ? StreamDirection.SendReceive : direction.StreamDirection;
		}

		internal static bool GetRtcpMultiplexingSupportFromCollection(AttributeCollection collection)
		{
			return GetFirst(collection, AttributeType.RtcpMuxAttribute) != null;
		}

		internal static CryptoAttribute[] GetCryptoAttributesFromCollection(AttributeCollection collection)
		{
			return Array.ConvertAll(Get(collection, AttributeType.CryptoAttribute), a => (CryptoAttribute)a);
		}

		internal static Ice.FingerprintAttribute GetFingerprintAttributeFromCollection(AttributeCollection collection)
		{
			return GetFirst(collection, AttributeType.IceFingerprintAttribute) as Ice.FingerprintAttribute;
		}

		internal static Attribute[] GetIceOptionAttributesFromCollection(AttributeCollection collection)
		{
			return Get(collection, AttributeType.IceOptionsAttribute);
		}

		internal static Attribute[] GetRtpExtMapAttributesFromCollection(AttributeCollection collection)
		{
			return Get(collection, AttributeType.RtpExtMapAttribute);
		}

		internal static Ice.PasswordAttribute GetIcePasswordAttributeFromCollection(AttributeCollection collection)
		{
			return GetFirst(collection, AttributeType.IcePasswordAttribute) as Ice.PasswordAttribute;
		}

		internal static Ice.UfragAttribute GetIceUfragAttributeFromCollection(AttributeCollection collection)
		{
			return GetFirst(collection, AttributeType.IceUfragAttribute) as Ice.UfragAttribute;
		}

		internal static SetupAttribute GetSetupAttributeFromCollection(AttributeCollection collection)
		{
			return GetFirst(collection, AttributeType.SetupAttribute) as SetupAttribute;
		}

		internal static GroupAttribute[] GetGroupAttributesFromCollection(AttributeCollection collection)
		{
			return Array.ConvertAll(Get(collection, AttributeType.GroupAttribute), a => (GroupAttribute)a);
		}

		#endregion

		public override string ToString()
		{
			var builder = new StringBuilder();
			// Each line ends with CRLF, in the order m, i, c, b, k, then attributes in list order.
			builder.Append(Media.ToString() + "\r\n");
			if (MediaTitle != null)
			{
				builder.Append("i=" + MediaTitle + "\r\n");
			}
			if (ConnectionData != null)
			{
				builder.Append(ConnectionData.ToString() + "\r\n");
			}
			foreach (var bandwidth in _Bandwidths)
			{
				builder.Append(bandwidth.ToString() + "\r\n");
			}
			if (EncryptionKey != null)
			{
				builder.Append(EncryptionKey.ToString() + "\r\n");
			}
			foreach (var attribute in _MediaAttributes)
			{
				builder.Append(attribute.ToString() + "\r\n");
			}
			return builder.ToString();
		}

		/// <summary>
		/// Parses an "m=" line and the lines that follow it, separated by '\n'.
		/// </summary>
		public static MediaDescription Parse(string s)
		{
			var lines = Utility.SplitAndClean(s);
			// Text that does not start with an m-line gives null rather than an exception.
			if (lines.Length == 0 || lines[0][0] != 'm')
			{
				return null;
			}
			var mediaDescription = new MediaDescription(Media.Parse(lines[0]));
			for (int i = 1; i < lines.Length; i++)
			{
				var line = lines[i];
				// Lines are sorted by their first letter, and letters other than i, c, b, k and a
				// are skipped. A repeated i, c or k line overwrites the earlier one, while b and a
				// lines accumulate.
				switch (line[0])
				{
					case 'i':
						// Substring(2) drops the "i=" prefix.
						mediaDescription.MediaTitle = line.Substring(2);
						break;
					case 'c':
						mediaDescription.ConnectionData = ConnectionData.Parse(line);
						break;
					case 'b':
						mediaDescription.AddBandwidth(Bandwidth.Parse(line));
						break;
					case 'k':
						mediaDescription.EncryptionKey = EncryptionKey.Parse(line);
						break;
					case 'a':
						// Goes through AddMediaAttribute, so a session-only attribute under the
						// m-line throws, and rtpmap links are built in whatever order the lines
						// come.
						mediaDescription.AddMediaAttribute(Attribute.Parse(line));
						break;
				}
			}
			return mediaDescription;
		}
	}
}
