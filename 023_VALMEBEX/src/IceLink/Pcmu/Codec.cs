namespace VALMEBEX.IceLink.Pcmu
{
	/// <summary>
	/// G.711 mu-law companding of 16-bit linear PCM samples.
	/// </summary>
	internal static class Codec
	{
		private const int Bias = 0x84;
		private const int Clip = 8159;
		private static readonly int[] SegmentEnds = { 0x3F, 0x7F, 0xFF, 0x1FF, 0x3FF, 0x7FF, 0xFFF, 0x1FFF };

		/// <summary>
		/// Compresses one sample (the low 16 bits of value, two's complement) to a mu-law byte.
		/// </summary>
		public static int Compress(int value)
		{
			int pcm = ((short)value) >> 2;
			int mask = 0xFF;
			if (pcm < 0)
			{
				pcm = -pcm;
				mask = 0x7F;
			}
			if (pcm > Clip)
			{
				pcm = Clip;
			}
			pcm += Bias >> 2;
			var segment = 0;
			while (segment < 8 && pcm > SegmentEnds[segment])
			{
				segment++;
			}
			if (segment >= 8)
			{
				return 0x7F ^ mask;
			}
			return ((segment << 4) | ((pcm >> (segment + 1)) & 0x0F)) ^ mask;
		}

		/// <summary>
		/// Expands a mu-law byte to a 16-bit linear sample.
		/// </summary>
		public static int Decompress(int value)
		{
			value = ~value;
			var t = (((value & 0x0F) << 3) + Bias) << ((value & 0x70) >> 4);
			return (value & 0x80) != 0 ? Bias - t : t - Bias;
		}
	}
}
