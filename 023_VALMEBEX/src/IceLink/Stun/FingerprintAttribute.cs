using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Represents a FINGERPRINT attribute.
	/// </summary>
	[ComVisible(true)]
	public class FingerprintAttribute : Attribute
	{
		/// <summary>
		/// The length field at offset 2 excludes this 20-byte header.
		/// </summary>
		private const int MessageHeaderSize = 20;
		private static readonly long XorValue = 0x5354554EL; // "STUN"
		private static Crc32 _Crc32 = new Crc32(Crc32.Crc32Polynomial);

		/// <summary>
		/// Gets or sets the data buffer containing the full STUN message.
		/// </summary>
		public DataBuffer MessageBuffer
		{
			get;
			set;
		}

		/// <summary>
		/// Gets the type value of this STUN attribute.
		/// </summary>
		public override int TypeValue
		{
			get
			{
				return Attribute.FingerprintType;
			}
		}

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.FingerprintAttribute"/> class.
		/// </summary>
		public FingerprintAttribute() { }

		public static FingerprintAttribute ReadValueFrom(DataBuffer buffer, int offset, DataBuffer messageBuffer)
		{
			var fingerprint = new FingerprintAttribute();

			// don't include this attribute in fingerprint truncation calculation
			int setOffset = 2; // message length
			int lengthBefore = messageBuffer.Read16(setOffset);
			try
			{
				// Temporarily rewrites the shared message buffer's length field. This assumes
				// messageBuffer spans exactly up to, but not including, this attribute.
				messageBuffer.Write16(messageBuffer.Length - MessageHeaderSize + fingerprint.GetLength(), setOffset);

				// The received value is XORed back before comparing, because the sender XORs the
				// CRC with the constant.
				if ((buffer.Read32(offset) ^ XorValue) != GetCheckSum(messageBuffer))
				{
					throw new Exception("Supplied checksum does not match calculated checksum.");
				}
			}
			finally
			{
				// Restores the original length even when the check throws, so the caller's buffer
				// is left unchanged.
				messageBuffer.Write16(lengthBefore, setOffset);
			}

			return fingerprint;
		}

		/// <summary>
		/// Gets the length required to serialize the value.
		/// </summary>
		/// <returns>Returns the length required to serialize the value.</returns>
		protected override int GetValueLength()
		{
			return 4;
		}

		/// <summary>
		/// Writes the value to a data buffer.
		/// </summary>
		/// <param name="buffer">The data buffer.</param>
		/// <param name="offset">The offset at which to write.</param>
		protected override void WriteValueTo(DataBuffer buffer, int offset)
		{
			// MessageBuffer must hold every preceding byte of the message, header included. The
			// CRC covers all of it.
			if (MessageBuffer == null)
			{
				throw new Exception("Message buffer must be set before writing fingerprint attribute.");
			}

			// don't include this attribute in fingerprint calculation
			int setOffset = 2; // message length
			int lengthBefore = MessageBuffer.Read16(setOffset);
			try
			{
				// GetLength() is this attribute's full serialized size, so the header length
				// counts FINGERPRINT itself while the CRC excludes it.
				MessageBuffer.Write16(MessageBuffer.Length - MessageHeaderSize + GetLength(), setOffset);
				buffer.Write32(GetCheckSum(MessageBuffer) ^ XorValue, offset);
			}
			finally
			{
				MessageBuffer.Write16(lengthBefore, setOffset);
			}
		}

		private static long GetCheckSum(DataBuffer messageBuffer)
		{
			// Covers only the Length bytes starting at Index, not the whole underlying array.
			return _Crc32.Compute(messageBuffer.Data, messageBuffer.Index, messageBuffer.Length);
		}

		/// <summary>
		/// Returns the string representation of this object.
		/// </summary>
		/// <returns>Returns the string representation of this object.</returns>
		public override string ToString()
		{
			return "FINGERPRINT";
		}
	}
}
