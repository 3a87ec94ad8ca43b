/*
 * Converts hue, saturation and brightness into an RGB colour. FromHsb picks one of six hue sectors
 * and builds the three channels from the brightness and the derived p, q and t levels; ToByte
 * clamps each level to 0..1 and scales it to 0..255.
 */
using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An RGB colour.
	/// </summary>
	public class Color
	{
		public int R { get; private set; }

		public int G { get; private set; }

		public int B { get; private set; }

		public Color(int r, int g, int b)
		{
			R = r;
			G = g;
			B = b;
		}

		/// <summary>
		/// Creates a colour from hue, saturation and brightness, each from 0 to 1.
		/// </summary>
		public static Color FromHsb(double hue, double saturation, double brightness)
		{
			// With no saturation the hue has no effect, so every channel takes the brightness.
			if (saturation <= 0)
			{
				var grey = ToByte(brightness);
				return new Color(grey, grey, grey);
			}
			// Only the fractional part of the hue is used, so 1.25 acts as 0.25 and -0.25 as 0.75.
			// For example, hue 0.5 gives h = 3.0, sector 3 and f = 0, so saturation 1 and
			// brightness 1 give (0, 255, 255).
			var h = (hue - Math.Floor(hue)) * 6.0;
			var sector = (int)Math.Floor(h);
			var f = h - sector;
			var p = brightness * (1.0 - saturation);
			var q = brightness * (1.0 - saturation * f);
			var t = brightness * (1.0 - saturation * (1.0 - f));
			switch (sector)
			{
				case 0: return new Color(ToByte(brightness), ToByte(t), ToByte(p));
				case 1: return new Color(ToByte(q), ToByte(brightness), ToByte(p));
				case 2: return new Color(ToByte(p), ToByte(brightness), ToByte(t));
				case 3: return new Color(ToByte(p), ToByte(q), ToByte(brightness));
				case 4: return new Color(ToByte(t), ToByte(p), ToByte(brightness));
				default: return new Color(ToByte(brightness), ToByte(p), ToByte(q));
			}
		}

		private static int ToByte(double value)
		{
			// Math.Round rounds halves to even by default, so 0.5 gives 127.5, which becomes 128.
			return (int)Math.Round(Math.Min(Math.Max(value, 0.0), 1.0) * 255.0);
		}
	}
}
