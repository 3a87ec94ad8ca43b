using Org.BouncyCastle.Math;

namespace Org.BouncyCastle.Crypto.Signers
{
    /// <summary>
    /// Deterministic calculators use the Init taking n, d and message; others use the random one.
    /// Check IsDeterministic to choose, then call NextK as needed.
    /// </summary>
    public interface IDsaKCalculator
    {
        /// <summary>Return true if this calculator is deterministic, false otherwise.</summary>
		bool IsDeterministic { get; }

		/// <summary>Non-deterministic initialiser.</summary>
		/// <param name="n">The order of the DSA group.</param>
		/// <param name="random">The source of randomness to use.</param>
		void Init(BigInteger n, Org.BouncyCastle.Security.SecureRandom random);

		/// <summary>Deterministic initialiser.</summary>
		/// <param name="n">The order of the DSA group.</param>
		/// <param name="d">The DSA private value.</param>
		/// <param name="message">The message being signed.</param>
		void Init(BigInteger n, BigInteger d, byte[] message);

		/// <summary>Return the next valid value of K.</summary>
		/// <returns>A K value.</returns>
		BigInteger NextK();
    }
}
