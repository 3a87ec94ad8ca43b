/*
 * Parses and serializes a Matroska ContentEncoding element: order, scope, type and an optional
 * nested ContentCompression. On writing, fields equal to their defaults are left out unless
 * WriteDefaultValues is set. The parser leaves the same defaults in place when a field is absent.
 */
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class ContentEncoding : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 98, 64 }; } }
		public override byte[] Id { get { return EbmlId; } }

		private static byte[] ContentEncodingOrderId = new byte[] { 80, 49 };
		private static byte[] ContentEncodingScopeId = new byte[] { 80, 50 };
		private static byte[] ContentEncodingTypeId = new byte[] { 80, 51 };

		public ContentEncoding()
			: base()
		{
			// Scope is the only field with a nonzero default, so it is set here; order and type
			// start at 0, which are their defaults.
			ContentEncodingScope = DefaultContentEncodingScope;
		}

		/// <summary>
		/// Parses a ContentEncoding. An absent field takes its default value, which is 1 for scope
		/// and 0 otherwise.
		/// </summary>
		public ContentEncoding(byte[] bytes)
			: this()
		{
			var a = 0;
			while (a < bytes.Length)
			{
				int b;
				var id = ReadId(bytes, a, out b);
				a = b;

				int c;
				var value = ReadValue(bytes, a, out c);
				a = c;

				if (Compare(id, ContentEncodingOrderId))
				{
					ContentEncodingOrder = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, ContentEncodingScopeId))
				{
					ContentEncodingScope = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, ContentEncodingTypeId))
				{
					ContentEncodingType = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, ContentCompression.EbmlId))
				{
					// The nested value bytes are parsed by ContentCompression's own constructor.
					ContentCompression = new ContentCompression(value);
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaContentEncoding: " + BitAssistant.GetHexString(id));
			}
		}

		public long ContentEncodingOrder { get; set; }

		public long ContentEncodingScope { get; set; }

		public long ContentEncodingType { get; set; }

		public ContentCompression ContentCompression { get; set; }

		public static long DefaultContentEncodingOrder { get { return 0; } }

		public static long DefaultContentEncodingScope { get { return 1; } }

		public static long DefaultContentEncodingType { get { return 0; } }

		protected override byte[] GetInnerBytes()
		{
			var outputStream = new ByteOutputStream();

			// Order 0, scope 1 and type 0 with WriteDefaultValues off write no fields, only the
			// compression element if one is set.
			if (WriteDefaultValues || ContentEncodingOrder != DefaultContentEncodingOrder)
			{
				WriteUnsignedInteger(ContentEncodingOrder, ContentEncodingOrderId, outputStream);
			}

			if (WriteDefaultValues || ContentEncodingScope != DefaultContentEncodingScope)
			{
				WriteUnsignedInteger(ContentEncodingScope, ContentEncodingScopeId, outputStream);
			}

			if (WriteDefaultValues || ContentEncodingType != DefaultContentEncodingType)
			{
				WriteUnsignedInteger(ContentEncodingType, ContentEncodingTypeId, outputStream);
			}

			if (ContentCompression != null)
			{
				outputStream.WriteBuffer(ContentCompression.GetBytes());
			}

			return outputStream.ToArray();
		}
	}
}
