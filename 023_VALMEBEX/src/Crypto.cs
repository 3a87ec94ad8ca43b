using System;
using System.Text;
using System.Security.Cryptography;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class Crypto
	{
		// Regex

		static Regex Base64Regex = new Regex("^(?:[A-Za-z0-9+/]{4})*(?:[A-Za-z0-9+/]{2}==|[A-Za-z0-9+/]{3}=)?$");

		// Hash
		
		public static byte[] Sha1Hash(string s)
		{
			var hash = new SHA1Managed();
			var bytes = Encoding.UTF8.GetBytes(s);
			return hash.ComputeHash(bytes);
		}
		
		// Base64

		public static string Base64Encode(byte[] b)
		{
			if (b == null) return null;
			return Convert.ToBase64String(b);
		}
		
		public static byte[] Base64Decode(string s)
		{
			if (s == null) return null;
			if (!Base64Regex.IsMatch(s)) return null;
			return Convert.FromBase64String(s);
		}
		
		public static bool TryBase64Encode(byte[] b, out string encoded)
		{
			try
			{
				encoded = Base64Encode(b);
				if (encoded == null) return false;
				return true;
			}
			catch (Exception)
			{
				encoded = null;
				return false;
			}
		}
		
		public static bool TryBase64Decode(string s, out byte[] decoded)
		{
			try
			{
				decoded = Base64Decode(s);
				if (decoded == null) return false;
				return true;
			}
			catch (Exception)
			{
				decoded = null;
				return false;
			}
		}
	}
}
