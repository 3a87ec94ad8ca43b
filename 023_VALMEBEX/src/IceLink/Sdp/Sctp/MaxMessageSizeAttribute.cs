using System;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Sctp
{
	/// <summary>
	/// A max message size attribute.
	/// </summary>
	[ComVisible(true)]
	public class MaxMessageSizeAttribute : Attribute
	{
		/// <summary>
		/// The max message size.
		/// </summary>
		public long MaxMessageSize
		{
			get;
			private set;
		}

		/// <summary>
		/// Both constructors go through this one so the attribute type and multiplexing category
		/// are always set.
		/// </summary>
		private MaxMessageSizeAttribute()
		{
			AttributeType = AttributeType.SctpMaxMessageSizeAttribute;
			MultiplexingCategory = AttributeCategory.Caution;
		}

		/// <summary>
		/// Creates a new max message size attribute.
		/// </summary>
		/// <param name="maxMessageSize">The max message size.</param>
		public MaxMessageSizeAttribute(long maxMessageSize)
			: this()
		{
			MaxMessageSize = maxMessageSize;
		}

		/// <summary>
		/// Creates a max message size attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The max message size attribute.</returns>
		public static MaxMessageSizeAttribute FromAttributeValue(string value)
		{
			// The value must be the whole number on its own; the parsed result is stored as a long
			// with no range check.
			long maxMessageSize = ParseAssistant.ParseLongValue(value);

			return new MaxMessageSizeAttribute()
			{
				MaxMessageSize = maxMessageSize
			};
		}

		/// <summary>
		/// Returns this max message size attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			StringBuilder builder = new StringBuilder();
			// Text that was parsed renders back as plain digits, so a value like "+100" becomes
			// "100".
			builder.Append(MaxMessageSize.ToString());
			return builder.ToString();
		}
	}
}
