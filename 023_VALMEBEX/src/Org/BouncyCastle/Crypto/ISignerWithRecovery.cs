namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// Signer with message recovery.
    /// </summary>
    public interface ISignerWithRecovery
        : ISigner
    {
        /// <summary>
        /// Reports whether the signature held the whole message or only part.
        /// </summary>
        bool HasFullMessage();

        byte[] GetRecoveredMessage();
        
        void UpdateWithRecoveredMessage(byte[] signature);
    }
}
