using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Username attribute.
	/// </summary>
	[ComVisible(true)]
	public class UsernameAttribute
		: Attribute
	{
		/// <summary>
		/// Used only by ReadValueFrom so that the decoded value goes through the size check in the
		/// Value setter.
		/// </summary>
		private UsernameAttribute()
		{

		}

		/// <summary>
		/// Constructs a new attribute.
		/// </summary>
		/// <param name="value">The username value.</param>
		public UsernameAttribute(string value)
		{
			Value = value;
		}

		/// <summary>
		/// Reads a new attribute value from an existing byte array.
		/// </summary>
		/// <param name="buffer">The data buffer to read from.</param>
		/// <param name="offset">The offset into the buffer at which to start reading.</param>
		/// <param name="length">The length of the value.</param>
		public static UsernameAttribute ReadValueFrom(DataBuffer buffer, int offset, int length)
		{
			// Whitespace is trimmed first and then trailing NUL characters are stripped, so
			// padding written by a peer does not become part of the name.
			var value = Utf8.Decode(buffer.Data, buffer.Index + offset, length).Trim();
			while (value.EndsWith("\0"))
			{
				value = value.Substring(0, value.Length - 1);
			}
			return new UsernameAttribute { Value = value };
		}

		/// <summary>
		/// Gets a user name.
		/// </summary>
		public string Value
		{
			get
			{
				return _Value;
			}
			set
			{
				// The 512-byte limit is on encoded size, not on characters; a multi-byte character
				// counts for more than one. Decoding is also checked, so an oversized incoming
				// value throws.
				if (Utf8.GetByteCount(value) > 512)
				{
					throw new Exception("value may not exceed 512 bytes in UTF-8 encoding.");
				}
				_Value = value;
			}
		}
		private string _Value;

		/// <summary>
		/// Gets the type value.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.UsernameType;
			}
		}

		// value

		/// <summary>
		/// Gets the length of this attribute value, in bytes.
		/// </summary>
		protected override int GetValueLength()
		{
			// The length must be computed in the same encoding that WriteValueTo uses, or the
			// header length and the written bytes will disagree.
			return Utf8.GetByteCount(Value);
		}

		/// <summary>
		/// Writes this attribute value into the given buffer.
		/// </summary>
		/// <param name="buffer">The buffer into which to write the value.</param>
		/// <param name="offset">The offset into the buffer at which to start writing the value.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.WriteBytes(Utf8.Encode(Value), offset);
		}

		/// <summary>
		/// Gets a string representation of this object.
		/// </summary>
		public override string ToString()
		{
			return string.Format("USERNAME {0}", Value);
		}
	}
}
