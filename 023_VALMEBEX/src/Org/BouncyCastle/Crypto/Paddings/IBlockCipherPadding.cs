namespace Org.BouncyCastle.Crypto.Paddings
{
    /// <summary>
    /// Block cipher padders are expected to conform to this interface
    /// </summary>
    public interface IBlockCipherPadding
    {
        /// <summary>Get the name of the algorithm.</summary>
		string PaddingName { get; }

		/// <summary>Initialise the padder.</summary>
		/// <param name="random">A random number source (if required).</param>
		void Init(Org.BouncyCastle.Security.SecureRandom random);

        /// <summary>Add the pad bytes to the passed in block, returning the number of bytes added.</summary>
        /// <remarks>The block must not be empty (i.e. full of padding bytes) when passed in.</remarks>
        int AddPadding(byte[] input, int inOff);

        /// <summary>Return the number of pad bytes present in the block.</summary>
        int PadCount(byte[] input);
    }
}
