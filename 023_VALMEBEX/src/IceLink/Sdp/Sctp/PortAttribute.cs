using System;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp.Sctp
{
	/// <summary>
	/// A port attribute.
	/// </summary>
	[ComVisible(true)]
	public class PortAttribute : Attribute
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
		/// The private constructor sets the type and category, which FromAttributeValue depends on.
		/// </summary>
		private PortAttribute()
		{
			AttributeType = AttributeType.SctpPortAttribute;
			MultiplexingCategory = AttributeCategory.Caution;
		}

		/// <summary>
		/// Creates a new port attribute.
		/// </summary>
		/// <param name="port">The port.</param>
		public PortAttribute(int port)
			: this()
		{
			Port = port;
		}

		/// <summary>
		/// Creates a port attribute from an attribute value.
		/// </summary>
		/// <param name="value">The attribute value.</param>
		/// <returns>The port attribute.</returns>
		public static PortAttribute FromAttributeValue(string value)
		{
			// The port is not range-checked, so any value ParseIntegerValue accepts is kept.
			int port = ParseAssistant.ParseIntegerValue(value);

			return new PortAttribute()
			{
				Port = port
			};
		}

		/// <summary>
		/// Returns this port attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append(Port.ToString());
			return builder.ToString();
		}
	}
}
