/*
 * Base for header extension elements whose payload is a short UTF-8 text. Text and its UTF-8 bytes
 * are kept in step: setting either one encodes or decodes the other, and neither accepts null.
 * Subclasses construct from text or from a parsed id and bytes, and the protected ParseBytes hands
 * them the id, the payload and the consumed size.
 */
using System;

namespace VALMEBEX.IceLink.Rtp
{
	internal abstract class HeaderShortSourceDescription : HeaderExtensionElement
	{
		private string _Text;
		private byte[] _TextUtf8;

		public override int Length
		{
			get
			{
				// Matches the one-byte form written by FillBytes: one header byte plus the
				// payload.
				return 1 + TextUtf8.Length;
			}
		}

		public string Text
		{
			get
			{
				return _Text;
			}
			private set
			{
				if (value == null)
				{
					throw new Exception("Text cannot be null.");
				}
				_Text = value;
				_TextUtf8 = Utf8.Encode(value);
			}
		}

		public byte[] TextUtf8
		{
			get
			{
				return _TextUtf8;
			}
			private set
			{
				if (value == null)
				{
					throw new Exception("Text (UTF-8) cannot be null.");
				}
				_TextUtf8 = value;
				_Text = Utf8.Decode(value);
			}
		}

		private HeaderShortSourceDescription(HeaderExtensionType type, HeaderExtensionForm form)
		{
			// Id stays -1 unless the constructor taking an id sets it.
			Id = -1;
			Type = type;
			Form = form;
		}

		public HeaderShortSourceDescription(HeaderExtensionType type, HeaderExtensionForm form, string text)
			: this(type, form)
		{
			Text = text;
		}

		public HeaderShortSourceDescription(HeaderExtensionType type, HeaderExtensionForm form, int id, byte[] textUtf8)
			: this(type, form)
		{
			Id = id;
			TextUtf8 = textUtf8;
		}

		internal override void FillBytes(DataBuffer buffer, int offset, out int bytesWritten)
		{
			buffer.Write4(Id, offset, 0);
			// The 4-bit length field holds the byte count minus one, so payloads of 1 to 16 bytes
			// fit; a 5-byte text writes 4 here and reports 6 bytes written.
			buffer.Write4(TextUtf8.Length - 1, offset, 4);
			buffer.WriteBytes(TextUtf8, offset + 1);
			bytesWritten = Length;
		}

		protected static void ParseBytes(DataBuffer buf, int offset, HeaderExtensionForm form, out int bytesRead, out int id, out byte[] textUtf8)
		{
			// The two-byte form has a whole id byte and a length byte that counts the text bytes.
			int headerBytes = form == HeaderExtensionForm.OneByte ? 1 : 2;
			id = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 0) : buf.Read8(offset);
			// The one-byte length is stored minus one, so a field value of 3 means 4 text bytes
			// and 5 bytes consumed.
			int length = form == HeaderExtensionForm.OneByte ? buf.Read4(offset, 4) + 1 : buf.Read8(offset + 1);
			textUtf8 = buf.Subset(offset + headerBytes, length).ToArray();
			bytesRead = headerBytes + length;
		}
	}
}
