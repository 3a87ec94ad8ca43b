namespace Org.BouncyCastle.Crypto
{
	/// <summary>
	/// General interface for processing a block of data in a stream and producing a final result.
	/// </summary>
	public interface IBlockResult
	{
		byte[] Collect();

		/// <summary>
		/// Writes into destination from offset and returns the number of bytes written.
		/// </summary>
		int Collect(byte[] destination, int offset);
	}
}
