namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// Callers state needs in bits, matching IEntropySource.EntropySize units.
    /// </summary>
    public interface IEntropySourceProvider
    {
        /// <summary>
        /// Return an IEntropySource with a security strength at least <b>bitsRequired</b>.
        /// </summary>
        /// <param name="bitsRequired">Size of the entropy (in bits) required.</param>
        IEntropySource Get(int bitsRequired);
    }
}
