/*
 * Encodes and decodes the media identification RTP header extension element, whose payload is a
 * UTF-8 identifier string. The identifier's bytes are encoded on first use and cached, and
 * FillBytes and Length both read that cached array, so the written size and the reported size stay
 * in step. ParseBytes reads the id and length for either header form and builds a new element
 * carrying the parsed id.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
	internal class HeaderSdesMid : HeaderExtensionElement
	{
		internal const string FormalName = "urn:ietf:params:rtp-hdrext:sdes:mid";

		private byte[] _TextUtf8;
		public string _Identifier;

		internal override void FillBytes(DataBuffer buffer, int offset, out int bytesWritten)
		{
			//translate
			int defId = Id;
			int defLen = TextUtf8.Length;
			//fill
			if (Form == HeaderExtensionForm.OneByte)
			{
				buffer.Write4(defId, offset, 0);
				// In the one-byte form the length nibble holds the byte count minus one, so
				// identifiers of 1 to 16 bytes fit; a 3-byte identifier writes 2 here and reports
				// 4 bytes written.
				buffer.Write4(defLen - 1, offset, 4);
				buffer.WriteBytes(TextUtf8, offset + 1);
				bytesWritten = defLen + 1;
			}
			else
			{
				// The two-byte form gives the id and the length a whole byte each, and the length
				// counts the text bytes directly, so the header adds 2.
				buffer.Write8(defId, offset);
				buffer.Write8(defLen, offset + 1);
				buffer.WriteBytes(TextUtf8, offset + 2);
				bytesWritten = defLen + 2;
			}
		}

		public override int Length
		{
			get
			{
				// One header byte plus the text, and a second header byte in the two-byte form,
				// matching bytesWritten in FillBytes.
				int length = 1 + TextUtf8.Length;
				if (Form == HeaderExtensionForm.TwoByte)
				{
					length++;
				}
				return length;
			}
		}

		private byte[] TextUtf8
		{
			get
			{
				// Constructors set _Identifier directly, so the bytes are encoded here on first
				// access and reused afterwards.
				if (_TextUtf8 == null)
				{
					_TextUtf8 = Utf8.Encode(Identifier);
				}
				return _TextUtf8;
			}
		}

		public string Identifier
		{
			get
			{
				return _Identifier;
			}
			private set
			{
				_Identifier = value;
				_TextUtf8 = Utf8.Encode(Identifier);
			}
		}

		private HeaderSdesMid(HeaderExtensionForm form)
		{
			Id = -1;
			Type = HeaderExtensionType.SdesMid;
			Form = form;
		}

		public HeaderSdesMid(string identifier, HeaderExtensionForm form)
			: this(form)
		{
			_Identifier = identifier;
		}

		public HeaderSdesMid(string identifier)
			: this(identifier, HeaderExtensionForm.OneByte)
		{

		}

		public static HeaderSdesMid ParseBytes(DataBuffer buf, int offset, out int bytesRead, HeaderExtensionForm form)
		{
			//read and parse
			int defId, defLen;
			if (form == HeaderExtensionForm.OneByte)
			{
				defId = buf.Read4(offset, 0);
				defLen = buf.Read4(offset, 4);
			}
			else
			{
				defId = buf.Read8(offset);
				defLen = buf.Read8(offset + 1);
			}
			string byteString;
			if (form == HeaderExtensionForm.OneByte)
			{
				// The one-byte length field stores the count minus one, hence the added one; in
				// both forms the total consumed is 2 plus the field value, so a one-byte field of
				// 4 reads 5 text bytes after one header byte, 6 bytes in all.
				byteString = buf.ReadUtf8String(offset + 1, defLen + 1);
			}
			else
			{
				byteString = buf.ReadUtf8String(offset + 2, defLen);
			}
			bytesRead = 2 + defLen;
			return new HeaderSdesMid(byteString, form)
			{
				Id = defId
			};
		}
	}
}
