namespace VALMEBEX.IceLink.Pcma
{
	/// <summary>
	/// G.711 A-law companding of 16-bit linear PCM samples.
	/// </summary>
	internal static class Codec
	{
		private static readonly int[] SegmentEnds = { 0x1F, 0x3F, 0x7F, 0xFF, 0x1FF, 0x3FF, 0x7FF, 0xFFF };

		/// <summary>
		/// Compresses one sample (the low 16 bits of value, two's complement) to an A-law byte.
		/// </summary>
		public static int Compress(int value)
		{
			int pcm = ((short)value) >> 3;
			int mask = 0xD5;
			if (pcm < 0)
			{
				mask = 0x55;
				pcm = -pcm - 1;
			}
			var segment = 0;
			while (segment < 8 && pcm > SegmentEnds[segment])
			{
				segment++;
			}
			if (segment >= 8)
			{
				return 0x7F ^ mask;
			}
			var alaw = segment << 4;
			alaw |= (segment < 2 ? pcm >> 1 : pcm >> segment) & 0x0F;
			return alaw ^ mask;
		}

		/// <summary>
		/// Expands an A-law byte to a 16-bit linear sample.
		/// </summary>
		public static int Decompress(int value)
		{
			value ^= 0x55;
			var t = (value & 0x0F) << 4;
			var segment = (value & 0x70) >> 4;
			if (segment == 0)
			{
				t += 8;
			}
			else
			{
				t = (t + 0x108) << (segment - 1);
			}
			return (value & 0x80) != 0 ? t : -t;
		}
	}
}
