using System;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Sctp
{
	/// <summary>
	/// A map attribute.
	/// </summary>
	[ComVisible(true)]
	public class MapAttribute : Attribute
	{
		/// <summary>
		/// The port.
		/// </summary>
		public int Port
		{
			get;
			private set;
		}

		/// <summary>
		/// The SCTP protocol.
		/// </summary>
		public string SctpProtocol
		{
			get;
			private set;
		}

		/// <summary>
		/// The streams.
		/// </summary>
		public int Streams
		{
			get;
			private set;
		}

		/// <summary>
		/// The private constructor sets the type and category, so instances built by
		/// FromAttributeValue carry them as well.
		/// </summary>
		private MapAttribute()
		{
			AttributeType = AttributeType.SctpMapAttribute;
			MultiplexingCategory = AttributeCategory.Caution;
		}

		/// <summary>
		/// Creates a new map attribute.
		/// </summary>
		/// <param name="port">The port.</param>
		/// <param name="protocol">The protocol.</param>
		/// <param name="streams">The streams.</param>
		public MapAttribute(int port, string protocol, int streams)
			: this()
		{
			Port = port;
			SctpProtocol = protocol;
			Streams = streams;
		}

		/// <summary>
		/// Creates a map attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The map attribute.</returns>
		public static MapAttribute FromAttributeValue(string value)
		{
			// The value is split on single spaces only, so a doubled space produces an empty token
			// that shifts the fields after it.
			var tokens = value.Split(' ');

			int port = ParseAssistant.ParseIntegerValue(tokens[0]);
			string sctpProtocol = tokens[1];
			// When the stream count is missing, the default is 16. Rendering always writes the
			// count, so "5000 webrtc-datachannel" comes back as "5000 webrtc-datachannel 16".
			int streams = tokens.Length > 2 ? ParseAssistant.ParseIntegerValue(tokens[2]) : 16;

			return new MapAttribute()
			{
				Port = port,
				SctpProtocol = sctpProtocol,
				Streams = streams
			};
		}

		/// <summary>
		/// Returns this map attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append(Port.ToString());
			builder.Append(" ");
			builder.Append(SctpProtocol);
			builder.Append(" ");
			builder.Append(Streams.ToString());
			return builder.ToString();
		}
	}
}
