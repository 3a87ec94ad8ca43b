using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Represents a ERROR-CODE attribute.
	/// </summary>
	[ComVisible(true)]
	public class ErrorCodeAttribute : Attribute
	{
		/// <summary>
		/// Gets or sets the code of the error.
		/// </summary>
		public int Code
		{
			get
			{
				return _Code;
			}
			set
			{
				// The range check also runs on values read from the wire. For example, class 2
				// with number 0 gives 200, which makes ReadValueFrom throw.
				if (value < 300 || value > 699)
				{
					throw new Exception("code must be in the range of 300 to 699.");
				}
				_Code = value;
			}
		}
		private int _Code;

		/// <summary>
		/// Gets or sets the reason for the error.
		/// </summary>
		public string Reason
		{
			get
			{
				return _Reason;
			}
			set
			{
				// Counts UTF-16 characters, not UTF-8 bytes, so a reason of 127 characters can
				// still encode to more than 127 bytes.
				if (value.Length > 127)
				{
					throw new Exception("reason must have fewer than 128 characters.");
				}
				_Reason = value;
			}
		}
		private string _Reason;

		/// <summary>
		/// Gets the type value of this STUN attribute.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.ErrorCodeType;
			}
		}

		private ErrorCodeAttribute() { }

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.ErrorCodeAttribute"/> class.
		/// </summary>
		/// <param name="code">The code of the error.</param>
		public ErrorCodeAttribute(int code) : this(code, null) { }

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.ErrorCodeAttribute"/> class.
		/// </summary>
		/// <param name="code">The code of the error.</param>
		/// <param name="reason">The reason for the error.</param>
		public ErrorCodeAttribute(int code, string reason)
		{
			Code = code;
			// A null reason becomes empty, so GetValueLength and WriteValueTo never see null.
			Reason = (reason == null) ? "" : reason;
		}

		public static ErrorCodeAttribute ReadValueFrom(DataBuffer buffer, int offset, int length)
		{
			// The value layout is 2 reserved bytes, then class, then number, then the reason. The
			// reason takes the remaining length - 4 bytes.
			offset += 2; // reserved
			var c = buffer.Read8(offset, out offset); // class
			var n = buffer.Read8(offset, out offset); // number
			var r = buffer.ReadUtf8String(offset, length - 4).Trim(); // reason

			return new ErrorCodeAttribute()
			{
				Code = c * 100 + n,
				Reason = r
			};
		}

		/// <summary>
		/// Gets the length required to serialize the value.
		/// </summary>
		/// <returns>Returns the length required to serialize the value.</returns>
		protected override int GetValueLength()
		{
			return 4 + Utf8.GetByteCount(Reason);
		}

		/// <summary>
		/// Writes the value to a data buffer.
		/// </summary>
		/// <param name="buffer">The data buffer.</param>
		/// <param name="offset">The offset at which to write.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			buffer.Write16(0, offset, out offset); // reserved
			// Splits the code back into class and number. For example, 487 is written as 4 and 87.
			buffer.Write8(Code / 100, offset, out offset); // class
			buffer.Write8(Code % 100, offset, out offset); // number
			buffer.WriteBytes(Utf8.Encode(Reason), offset);
		}

		/// <summary>
		/// Returns the string representation of this object.
		/// </summary>
		/// <returns>Returns the string representation of this object.</returns>
		public override string ToString()
		{
			return string.Format("ERROR-CODE {0} {1}", Code.ToString(), Reason);
		}
	}
}
