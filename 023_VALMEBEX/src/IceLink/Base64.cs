using System;
using System.Runtime.CompilerServices;
using System.Text.RegularExpressions;

#if !JAVA
using System.Runtime.InteropServices;
#endif

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Static Base64 methods.
	/// </summary>
	[ComVisible(true)]
	public class Base64
	{
		private static Regex Base64Regex = new Regex("^(?:[A-Za-z0-9+/]{4})*(?:[A-Za-z0-9+/]{2}==|[A-Za-z0-9+/]{3}=)?$");

		#region Encode

		/// <summary>
		/// Encodes the bytes as a string.
		/// </summary>
		public static string Encode(byte[] b)
		{
			if (b == null)
			{
				return null;
			}
			return Convert.ToBase64String(b);
		}

		/// <summary>
		/// Encodes the buffer as a string.
		/// </summary>
		public static string EncodeBuffer(DataBuffer buffer)
		{
			if (buffer == null)
			{
				return null;
			}
			return Convert.ToBase64String(buffer.Data, buffer.Index, buffer.Length);
		}

		#endregion

		#region Decode

		/// <summary>
		/// Decodes the string as bytes.
		/// </summary>
		public static byte[] Decode(string s)
		{
			if (s == null)
			{
				return null;
			}

			s = s.Replace("\r", "").Replace("\n", "");

			var missingPadChars = (4 - s.Length % 4) % 4;
			if (missingPadChars == 1)
			{
				s = s + "=";
			}
			else if (missingPadChars == 2)
			{
				s = s + "==";
			}
			else if (missingPadChars == 3)
			{
				s = s + "===";
			}

			s = s.Replace("-", "+").Replace("_", "/");

			if (!Base64Regex.IsMatch(s))
			{
				return null;
			}

			return Convert.FromBase64String(s);
		}

		#endregion

		#region Try Encode

		/// <summary>
		/// Tries to encode the bytes as a string.
		/// </summary>
		public static bool TryEncode(byte[] b, out string encoded)
		{
			try
			{
				encoded = Encode(b);
				if (encoded == null)
				{
					return false;
				}
				return true;
			}
			catch (Exception)
			{
				encoded = null;
				return false;
			}
		}

		/// <summary>
		/// Tries to encode the buffer as a string.
		/// </summary>
		public static bool TryEncodeBuffer(DataBuffer buffer, out string encoded)
		{
			try
			{
				encoded = EncodeBuffer(buffer);
				if (encoded == null)
				{
					return false;
				}
				return true;
			}
			catch (Exception)
			{
				encoded = null;
				return false;
			}
		}

		#endregion

		#region Try Decode

		/// <summary>
		/// Tries to decode the string as bytes.
		/// </summary>
		public static bool TryDecode(string s, out byte[] decoded)
		{
			try
			{
				decoded = Decode(s);
				if (decoded == null)
				{
					return false;
				}
				return true;
			}
			catch (Exception)
			{
				decoded = null;
				return false;
			}
		}

		#endregion
	}
}
