/*
 * Models the audio settings element of a Matroska track and converts it to and from EBML bytes.
 * The byte constructor reads ID/value pairs, fills the four fields it knows and logs any other ID.
 * GetInnerBytes writes the fields back and leaves out values equal to their defaults unless
 * WriteDefaultValues is set.
 */
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Matroska
{
	[ComVisible(true)]
	public class Audio : Element
	{
		public static byte[] EbmlId { get { return new byte[] { 225 }; } }
		public override byte[] Id { get { return EbmlId; } }

		private static byte[] SamplingFrequencyId = new byte[] { 181 };
		private static byte[] OutputSamplingFrequencyId = new byte[] { 120, 181 };
		private static byte[] ChannelsId = new byte[] { 159 };
		private static byte[] BitDepthId = new byte[] { 98, 100 };

		public float SamplingFrequency { get; set; }

		public float? OutputSamplingFrequency { get; set; }

		public long Channels { get; set; }

		public long? BitDepth { get; set; }

		public static float DefaultSamplingFrequency { get { return 8000; } }

		public static long DefaultChannels { get { return 1; } }

		public Audio()
			: base()
		{
			SamplingFrequency = DefaultSamplingFrequency;
			Channels = DefaultChannels;
		}

		public Audio(byte[] bytes)
			: this()
		{
			// This runs after this(), so a field missing from the bytes keeps 8000 Hz or 1
			// channel, and the two nullable fields stay null.
			var b = 0;

			while (b < bytes.Length)
			{
				int c;
				var id = ReadId(bytes, b, out c);
				// ReadId and ReadValue each report the offset just past what they consumed, so the
				// loop advances past unrecognized IDs too.
				b = c;

				int d;
				var value = ReadValue(bytes, b, out d);
				b = d;

				if (Compare(id, SamplingFrequencyId))
				{
					SamplingFrequency = ReadFloat(value);
					continue;
				}

				if (Compare(id, OutputSamplingFrequencyId))
				{
					OutputSamplingFrequency = ReadFloat(value);
					continue;
				}

				if (Compare(id, ChannelsId))
				{
					Channels = ReadUnsignedInteger(value);
					continue;
				}

				if (Compare(id, BitDepthId))
				{
					BitDepth = ReadUnsignedInteger(value);
					continue;
				}

				Log.Warn("Unrecognized ID in MatroskaAudio: " + BitAssistant.GetHexString(id));
			}
		}

		protected override byte[] GetInnerBytes()
		{
			var outputStream = new ByteOutputStream();

			if (WriteDefaultValues || SamplingFrequency != DefaultSamplingFrequency)
			{
				WriteFloat(SamplingFrequency, SamplingFrequencyId, outputStream);
			}

			if (WriteDefaultValues || OutputSamplingFrequency != null)
			{
				// With defaults forced and no output rate set, the sampling rate is copied into
				// the property itself, so it stays set after serializing; 48000 Hz writes and
				// keeps an output rate of 48000.
				if (WriteDefaultValues && OutputSamplingFrequency == null)
				{
					OutputSamplingFrequency = SamplingFrequency;
				}
				WriteFloat(OutputSamplingFrequency.Value, OutputSamplingFrequencyId, outputStream);
			}

			if (WriteDefaultValues || Channels != DefaultChannels)
			{
				WriteUnsignedInteger(Channels, ChannelsId, outputStream);
			}

			// Bit depth has no default, so it is written only when set, even with
			// WriteDefaultValues.
			if (BitDepth != null)
			{
				WriteUnsignedInteger(BitDepth.Value, BitDepthId, outputStream);
			}

			return outputStream.ToArray();
		}
	}
}
