using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Utility functions.
	/// </summary>
	[ComVisible(true)]
	public static class Utility
	{
		/// <summary>
		/// Creates a long term key.
		/// </summary>
		/// <param name="username">The username.</param>
		/// <param name="realm">The realm.</param>
		/// <param name="password">The password.</param>
		public static byte[] CreateLongTermKey(string username, string realm, string password)
		{
			// The key is the MD5 of "username:realm:password". The parts are joined as given, with
			// no trimming or escaping.
			string value = String.Format("{0}:{1}:{2}", username, realm, password);
			return HashContextBase.Compute(HashType.Md5, value).ToArray();
		}

		/// <summary>
		/// Creates a short term key.
		/// </summary>
		/// <param name="password">The password.</param>
		public static byte[] CreateShortTermKey(string password)
		{
			// The short-term key is just the password's UTF-8 bytes, with no hashing.
			return Utf8.Encode(password);
		}
	}
}
