using Org.BouncyCastle.Math;

namespace Org.BouncyCastle.Crypto
{
    /// <summary>
    /// GenerateSignature returns r and s as a two-element array; VerifySignature takes them back as
    /// separate arguments.
    /// </summary>
    public interface IDsa
    {
        /// <summary>The name of the algorithm.</summary>
        string AlgorithmName { get; }

        /// <summary>Initialise the signer for signing or verification.</summary>
        void Init(bool forSigning, ICipherParameters parameters);

        /// <summary>Generate a signature for the given message using the key we were initialised with.</summary>
        BigInteger[] GenerateSignature(byte[] message);

        /// <summary>Return true if the signature for the passed in message is valid.</summary>
        bool VerifySignature(byte[] message, BigInteger r, BigInteger s);
    }
}
