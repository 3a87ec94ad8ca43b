using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// An unknown attribute.
	/// </summary>
	[ComVisible(true)]
	public class UnknownAttribute : Attribute
	{
		/// <summary>
		/// Gets or sets the name.
		/// </summary>
		public string Name
		{
			get;
			private set;
		}

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		public string Value
		{
			get;
			private set;
		}

		/// <summary>
		/// Creates a new unknown attribute.
		/// </summary>
		/// <param name="name">The name.</param>
		/// <param name="value">The value.</param>
		public UnknownAttribute(string name, string value)
		{
			// Neither name nor value is checked for null, so the attribute can hold whatever text
			// the parser passes through.
			Name = name;
			Value = value;
			AttributeType = AttributeType.UnknownAttribute;
		}

		/// <summary>
		/// Returns this unknown attribute's value portion.
		/// </summary>
		/// <returns>The value of this attribute.</returns>
		protected override string GetAttributeValue()
		{
			// Only the value is returned; how Name reaches the rendered line depends on the base
			// Attribute class.
			return Value;
		}
	}
}
