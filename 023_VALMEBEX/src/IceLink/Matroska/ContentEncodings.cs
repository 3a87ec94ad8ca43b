/*
 * Parses and serializes the ContentEncodings container, a list of ContentEncoding children kept in
 * the order they were read.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class ContentEncodings : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 109, 128 }; } }
		public override byte[] Id { get { return EbmlId; } }

		public ContentEncodings()
			: base()
		{
		}

		public ContentEncodings(byte[] bytes)
			: this()
		{
			var encodings = new List<ContentEncoding>();

			var a = 0;
			while (a < bytes.Length)
			{
				int b;
				var id = ReadId(bytes, a, out b);
				a = b;

				int c;
				var value = ReadValue(bytes, a, out c);
				a = c;

				if (Compare(id, ContentEncoding.EbmlId))
				{
					encodings.Add(new ContentEncoding(value));
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaContentEncodings: " + BitAssistant.GetHexString(id));
			}

			// ContentEncodingElements stays null when no encoding was found; unknown IDs are
			// logged and skipped.
			if (encodings.Count > 0)
			{
				ContentEncodingElements = encodings.ToArray();
			}
		}

		public ContentEncoding[] ContentEncodingElements { get; set; }

		protected override byte[] GetInnerBytes()
		{
			var outputStream = new ByteOutputStream();
			
			// A null or empty list yields empty content.
			if (ContentEncodingElements != null)
			{
				foreach (var value in ContentEncodingElements)
				{
					outputStream.WriteBuffer(value.GetBytes());
				}
			}

			return outputStream.ToArray();
		}
	}
}
