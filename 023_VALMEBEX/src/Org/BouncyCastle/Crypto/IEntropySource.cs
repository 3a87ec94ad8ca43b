namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// EntropySize is in bits, so GetEntropy yields EntropySize / 8 bytes, e.g. 256 bits gives 32.
    /// </summary>
    public interface IEntropySource
    {
        /// <summary>
        /// Return whether or not this entropy source is regarded as prediction resistant.
        /// </summary>
        bool IsPredictionResistant { get; }

        /// <summary>
        /// Size of the entropy provided by this source, in bits.
        /// </summary>
        int EntropySize { get; }

        /// <summary>
        /// Return the required amount of entropy.
        /// </summary>
        /// <returns>A byte array containing the entropy.</returns>
        byte[] GetEntropy();
    }
}
