namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// Interface for verifiers factories for algorithm details objects.
    /// </summary>
    public interface IVerifier
    {
        bool IsVerified(byte[] data);
        /// <summary>
        /// Checks only length bytes of source starting at off.
        /// </summary>
        bool IsVerified(byte[] source, int off, int length);
    }
}
