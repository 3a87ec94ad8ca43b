using System;
using System.Text;
using System.Runtime.InteropServices;

using VALMEBEX;
using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
	/// <summary>
	/// A RTP extmap attribute.
	/// </summary>
	[ComVisible(true)]
	public class ExtMapAttribute : Attribute
	{
		/// <summary>
		/// Gets or sets the ID.
		/// </summary>
		public int Id
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the URI.
		/// </summary>
		public string Uri
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets or sets the extension attributes.
		/// </summary>
		public string ExtensionAttributes
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the direction.
		/// </summary>
		public StreamDirection Direction
		{
			get
			{
				return _Direction;
			}
			set
			{
				_Direction = value;
			}
		}
		/// <summary>
		/// Unset means no "/direction" is written at all, which is different from writing an
		/// explicit send-receive direction.
		/// </summary>
		private StreamDirection _Direction = StreamDirection.Unset;

		/// <summary>
		/// Every public constructor and the parser chain through this one, so the type and the
		/// Special category are always set.
		/// </summary>
		private ExtMapAttribute()
		{
			AttributeType = AttributeType.RtpExtMapAttribute;
			MultiplexingCategory = AttributeCategory.Special;
		}

		/// <summary>
		/// Creates a new RTP extmap attribute.
		/// </summary>
		/// <param name="id">The ID.</param>
		/// <param name="uri">The URI.</param>
		public ExtMapAttribute(int id, string uri)
			: this()
		{
			Id = id;
			Uri = uri;
		}

		/// <summary>
		/// Creates a new RTP extmap attribute with direction.
		/// </summary>
		/// <param name="id">The ID.</param>
		/// <param name="uri">The URI.</param>
		/// <param name="direction">The direction.</param>
		public ExtMapAttribute(int id, string uri, StreamDirection direction)
			: this(id, uri)
		{
			Direction = direction;
		}

		/// <summary>
		/// Returns this RTP extmap attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			var builder = new StringBuilder();
			builder.Append(Id.ToString());

			// A direction is written as "id/dir", for example "3/sendonly uri".
			if (Direction != StreamDirection.Unset)
			{
				string dirString = StreamDirectionHelper.DirectionToString(Direction);
				builder.Append("/");
				builder.Append(dirString);
			}

			builder.Append(" ");
			builder.Append(Uri);

			// Extension attributes follow the URI after one space, and an empty string is treated
			// the same as null.
			if (!String.IsNullOrEmpty(ExtensionAttributes))
			{
				builder.Append(" ");
				builder.Append(ExtensionAttributes);
			}

			return builder.ToString();
		}

		/// <summary>
		/// Creates a RTP extmap attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The RTP extmap attribute.</returns>
		public static ExtMapAttribute FromAttributeValue(string value)
		{
			// A space is required. If there is none, spaceInd is -1 and the Substring calls below
			// throw.
			int spaceInd = value.IndexOf(" ");
			int slashInd = value.IndexOf("/");

			// A slash counts as a direction only if it comes before the first space; a slash
			// inside the URI, as in "1 urn:a/b", is ignored.
			bool directionSpecified = slashInd > -1 && spaceInd > slashInd;

			// Send-receive is only the fallback here; it is applied only when a direction is
			// actually present, so a parsed value without one stays Unset and renders without one.
			StreamDirection direction = StreamDirection.SendReceive;

			// The id ends at whichever comes first, the slash or the space; for "2/recvonly x",
			// the text "2" is parsed.
			int id = ParseAssistant.ParseIntegerValue(value.Substring(0, slashInd > -1 ? MathAssistant.Min(spaceInd, slashInd) : spaceInd));

			if (directionSpecified)
			{
				// For "2/recvonly x" the slash is at 1 and the space at 10, so the eight
				// characters from 2, "recvonly", are taken.
				direction = StreamDirectionHelper.DirectionFromString(value.Substring(slashInd + 1, spaceInd - slashInd - 1));
			}

			string remainder = value.Substring(spaceInd + 1);
			int remainderSpaceInd = remainder.IndexOf(" ");
			string uri = "";
			string extensionAttributes = "";
			// Only the first space after the id splits the URI from the attributes; everything
			// after it, including more spaces, is kept as one string.
			if (remainderSpaceInd == -1)
			{
				uri = remainder;
			}
			else
			{
				uri = remainder.Substring(0, remainderSpaceInd);
				extensionAttributes = remainder.Substring(remainderSpaceInd + 1);
			}

			var att = new ExtMapAttribute(id, uri);

			if (directionSpecified)
			{
				att.Direction = direction;
			}

			if (!String.IsNullOrEmpty(extensionAttributes))
			{
				att.ExtensionAttributes = extensionAttributes;
			}

			return att;
		}
	}
}
