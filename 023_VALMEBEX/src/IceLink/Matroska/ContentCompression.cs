/*
 * Parses and serializes a Matroska ContentCompression element, which holds an algorithm number and
 * optional settings bytes. Unknown child IDs are logged and skipped.
 */
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class ContentCompression : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 80, 52 }; } }
		public override byte[] Id { get { return EbmlId; } }

		private static byte[] ContentCompAlgoId = new byte[] { 66, 84 };
		private static byte[] ContentCompSettingsId = new byte[] { 66, 85 };

		public ContentCompression()
			: base()
		{
		}

		public ContentCompression(byte[] bytes)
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

				if (Compare(id, ContentCompAlgoId))
				{
					ContentCompAlgo = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, ContentCompSettingsId))
				{
					// The settings are kept as the raw value bytes and are not parsed further.
					ContentCompSettings = value;
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaContentCompression: " + BitAssistant.GetHexString(id));
			}
		}

		public long ContentCompAlgo { get; set; }

		public byte[] ContentCompSettings { get; set; }

		public static long DefaultContentCompAlgo { get { return 0; } }

		protected override byte[] GetInnerBytes()
		{
			var outputStream = new ByteOutputStream();

			// Algorithm 0 is the default and is left out unless WriteDefaultValues is set; the
			// parser likewise leaves the field at 0 when it is absent.
			if (WriteDefaultValues || ContentCompAlgo != DefaultContentCompAlgo)
			{
				WriteUnsignedInteger(ContentCompAlgo, ContentCompAlgoId, outputStream);
			}

			if (ContentCompSettings != null)
			{
				Write(ContentCompSettings, ContentCompSettingsId, outputStream);
			}

			return outputStream.ToArray();
		}
	}
}
