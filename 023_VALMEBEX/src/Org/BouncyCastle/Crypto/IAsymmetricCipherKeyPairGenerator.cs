namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// Init must come before GenerateKeyPair, which relies on the parameters given there.
    /// </summary>
    public interface IAsymmetricCipherKeyPairGenerator
    {        
        /// <summary>Intialise the key pair generator.</summary>
        /// <param name="parameters">the number of bits in the key, and a source of randomness, defined within a Key Generation Parameters class.</param>
        void Init(
			KeyGenerationParameters parameters);

        /// <summary>Generate a new asymmetric cipher key pair from the previously passed in parameters.</summary>
        AsymmetricCipherKeyPair GenerateKeyPair();
    }
}
