using System.Text;

#if !JAVA
using System.Runtime.InteropServices;
#endif

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Static ASCII conversion methods.
	/// </summary>
	[ComVisible(true)]
	public class Ascii
	{
		/// <summary>
		/// Encodes the input.
		/// </summary>
		public static byte[] Encode(string input)
		{
			return Encoding.ASCII.GetBytes(input);
		}

		/// <summary>
		/// Gets the number of bytes required to encode the input.
		/// </summary>
		public static int GetByteCount(string input)
		{
			return Encoding.ASCII.GetByteCount(input);
		}

		/// <summary>
		/// Decodes the input.
		/// </summary>
		public static string Decode(byte[] input)
		{
			return Decode(input, 0, input.Length);
		}

		/// <summary>
		/// Decodes the input.
		/// </summary>
		public static string Decode(byte[] input, int index, int length)
		{
			return Encoding.ASCII.GetString(input, index, length);
		}
	}
}
