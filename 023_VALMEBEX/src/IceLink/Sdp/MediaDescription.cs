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
		private List<Attribute> _MediaAttributes = new List<Attribute>();
		private List<Bandwidth> _Bandwidths = new List<Bandwidth>();

		public Media Media { get; private set; }

		public string MediaTitle { get; set; }

		public ConnectionData ConnectionData { get; set; }

		public EncryptionKey EncryptionKey { get; set; }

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
			if (!Attribute.IsMediaLevel(attribute.GetType()))
			{
				throw new Exception("Attribute is session-only.");
			}
			_MediaAttributes.Add(attribute);
		}

		public void InsertMediaAttribute(Attribute attribute, int index)
		{
			if (!Attribute.IsMediaLevel(attribute.GetType()))
			{
				throw new Exception("Attribute is session-only.");
			}
			_MediaAttributes.Insert(index, attribute);
		}

		public bool RemoveMediaAttribute(Attribute attribute)
		{
			return _MediaAttributes.Remove(attribute);
		}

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
			if (map == null)
			{
				return;
			}
			foreach (var feedback in GetAttributes<Rtcp.FeedbackAttribute>())
			{
				if (feedback.PayloadType == map.PayloadType && feedback.ToString() == Rtcp.FeedbackAttribute.NackPliAttribute(map.PayloadType).ToString())
				{
					return;
				}
			}
			InsertMediaAttribute(Rtcp.FeedbackAttribute.NackPliAttribute(map.PayloadType), index + 1);
		}

		public Rtp.SsrcAttribute[] GetSsrcAttributes() { return GetAttributes<Rtp.SsrcAttribute>(); }

		public Rtp.RidAttribute[] GetRidAttributes() { return GetAttributes<Rtp.RidAttribute>(); }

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
			if (lines.Length == 0 || lines[0][0] != 'm')
			{
				return null;
			}
			var mediaDescription = new MediaDescription(Media.Parse(lines[0]));
			for (int i = 1; i < lines.Length; i++)
			{
				var line = lines[i];
				switch (line[0])
				{
					case 'i':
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
						mediaDescription.AddMediaAttribute(Attribute.Parse(line));
						break;
				}
			}
			return mediaDescription;
		}
	}
}
